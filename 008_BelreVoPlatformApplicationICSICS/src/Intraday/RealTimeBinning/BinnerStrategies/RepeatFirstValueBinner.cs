/*
 * Stamps every bin with the first value this instance has seen. That value is kept in a field
 * across calls and across BinData invocations, so later data never changes it once it is set.
 */
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using BelreVo.Platform.Application.ICS.Utilities;

// 2017-10-23/ER 108492: Colapase by one interaday data
namespace BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.Intraday.RealTimeBinning.BinnerStrategies
{
    internal class RepeatFirstValueBinner : BinnerStrategy
    {
        /// <summary>
        /// Stays NA until a value is found; after it holds a non-NA value it is never replaced.
        /// </summary>
        private ResultData _firstValue;

        public RepeatFirstValueBinner(
            DateTimeFieldDataPair currentBin,
            IntradayFrequency binSize)
            : base(currentBin, binSize)
        {
            _firstValue = ResultData.NaData;
        }

        protected override DateTimeFieldDataPair BinDataCore(DateTimeFieldDataPair currentBin, IList<DateTimeFieldDataPair> data)
        {
            Contract.Requires(currentBin != null);
            Contract.Requires(currentBin.DateTime.Value != NA.Val);
            Contract.Requires(data != null);
            
            // The value is taken from the bin's own value first, else from the first item even if
            // that item is NA, in which case the next call tries again. For example, first bin
            // items 10 and 12 give 10, and a later bin with 15 also gives 10.
            if (_firstValue.Value == NA.Val)
            {
                _firstValue = currentBin.FieldData;
                if (_firstValue.Value == NA.Val && data.Any())
                {
                    _firstValue = data.First().FieldData;
                }
            }

            var result = new DateTimeFieldDataPair(currentBin.DateTime, _firstValue);
            // 2018-01-10: Add flag to indicate bin was created due to collapsing
            if (currentBin.GetCreatedNewBin()) result.SetCreatedNewBin(true);
            return result;
        }
    }
}
