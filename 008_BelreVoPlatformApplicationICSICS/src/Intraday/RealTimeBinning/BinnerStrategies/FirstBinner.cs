/*
 * Keeps the first real value of a bin. A bin that already holds a value is returned unchanged;
 * otherwise the first non-NA item's data is used, and if there is none the bin's NA stays.
 */
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using BelreVo.Platform.Application.ICS.Utilities;

// 2017-10-23/ER 108492: Colapase by one interaday data
namespace BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.Intraday.RealTimeBinning.BinnerStrategies
{
    internal class FirstBinner : BinnerStrategy
    {
        public FirstBinner(
            DateTimeFieldDataPair currentBin,
            IntradayFrequency binSize)
            : base(currentBin, binSize)
        {
        }
        
        protected override DateTimeFieldDataPair BinDataCore(DateTimeFieldDataPair currentBin, IList<DateTimeFieldDataPair> data)
        {
            Contract.Requires(currentBin != null);
            Contract.Requires(currentBin.DateTime.Value != NA.Val);
            Contract.Requires(data != null);
            
            var value = currentBin.FieldData;

            // The bin is returned as it is, so whatever createdNewBin flag it carries stays.
            if (value.Value != NA.Val && currentBin.DateTime.Value != NA.Val)
            {
                return currentBin;
            }
            // For example, items NA, 4, 7 give 4, and the loop stops at the first hit.
            for (var i = 0; i < data.Count; i++)
            {
                if (data[i].FieldData.Value != NA.Val)
                {
                    value = data[i].FieldData;
                    break;
                }
            }
            var result = new DateTimeFieldDataPair(currentBin.DateTime, value);
            // 2018-01-10: Add flag to indicate bin was created due to collapsing
            if (currentBin.GetCreatedNewBin()) result.SetCreatedNewBin(true);
            return result;
        }
    }
}
