/*
 * Replaces the bin's value with that of the last item whose time and value are both not NA. If no
 * such item exists, the bin keeps its current value.
 */
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using BelreVo.Platform.Application.ICS.Utilities;

// 2017-10-23/ER 108492: Colapase by one interaday data
namespace BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.Intraday.RealTimeBinning.BinnerStrategies
{
    internal class LastBinner : BinnerStrategy
    {
        public LastBinner(
            DateTimeFieldDataPair currentBin,
            IntradayFrequency binSize)
            :base(currentBin, binSize)
        {
        }
        protected override DateTimeFieldDataPair BinDataCore(DateTimeFieldDataPair currentBin, IList<DateTimeFieldDataPair> data)
        {
            Contract.Requires(currentBin != null);
            Contract.Requires(currentBin.DateTime.Value != NA.Val);
            Contract.Requires(data != null);
            
            var result = currentBin.FieldData;
            // For example, items 3, 5 and then an NA value give 5. Items with an NA time are
            // ignored too.
            var value = data.LastOrDefault(x => x.DateTime.Value != NA.Val && x.FieldData.Value != NA.Val);

            if (value != null)
            {
                result = value.FieldData;
            }

            var bin = new DateTimeFieldDataPair(currentBin.DateTime, result);
            // 2018-01-10: Add flag to indicate bin was created due to collapsing
            if (currentBin.GetCreatedNewBin()) bin.SetCreatedNewBin(true);
            return bin;
        }
    }
}
