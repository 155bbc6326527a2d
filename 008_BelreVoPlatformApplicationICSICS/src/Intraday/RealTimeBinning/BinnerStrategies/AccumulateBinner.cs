/*
 * Sums the values that fall into one bin onto the bin's current value and skips NA entries. It
 * returns a bin with the same time and the total. The bin is NA only when neither the bin nor any
 * item held a value.
 */
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using BelreVo.Platform.Application.ICS.Utilities;

// 2017-10-23/ER 108492: Colapase by one interaday data
namespace BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.Intraday.RealTimeBinning.BinnerStrategies
{
    internal class AccumulateBinner : BinnerStrategy
    {
        public AccumulateBinner(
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
            
            double result = currentBin.FieldData.ValueAs<double>();
            bool hasValue = result != NA.Val;

            // An NA starting value counts as 0, so that a fresh bin can be summed. For example, an
            // NA bin with items 2 and 3 gives 5.
            result = hasValue ? result : 0;

            foreach (var val in data)
            {
                if (val.FieldData.Value != NA.Val)
                {
                    hasValue = true;
                    result += val.FieldData.ValueAs<double>();
                }
            }

            // Without this step, a bin with no real values would come out as 0 instead of NA.
            if (!hasValue)
            {
                result = NA.NAFromT<double>();
            }

            var bin = new DateTimeFieldDataPair(currentBin.DateTime, currentBin.FieldData.With(result));
            // 2018-01-10: Add flag to indicate bin was created due to collapsing
            if (currentBin.GetCreatedNewBin()) bin.SetCreatedNewBin(true);
            return bin;
        }
    }
}
