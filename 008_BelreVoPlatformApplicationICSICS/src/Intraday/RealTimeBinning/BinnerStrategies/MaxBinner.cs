/*
 * Computes a running maximum that starts from the bin's current value and folds in each item
 * through NaAwareMax. NA never wins over a real number, so the result is NA only when the bin and
 * all items are NA.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using BelreVo.Platform.Application.ICS.Utilities;

// 2017-10-23/ER 108492: Colapase by one interaday data
namespace BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.Intraday.RealTimeBinning.BinnerStrategies
{
    internal class MaxBinner : BinnerStrategy
    {
        public MaxBinner(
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
            
            // For example, an NA bin with items 4, NA and 9 folds to 4, then 4, then 9.
            var max = currentBin.FieldData.ValueAs<double>();

            foreach (var val in data)
            {
                max = NaAwareMax(max, val.FieldData.ValueAs<double>());
            }
            var bin = new DateTimeFieldDataPair(currentBin.DateTime, currentBin.FieldData.With(max));
            // 2018-01-10: Add flag to indicate bin was created due to collapsing
            if (currentBin.GetCreatedNewBin()) bin.SetCreatedNewBin(true);
            return bin;
        }

        /// <summary>
        /// NA works as the identity on either side, so two NAs return NA, and a single real number
        /// passes through unchanged.
        /// </summary>
        private static double NaAwareMax(double first, double second)
        {
            if (first == NA.Val)
            {
                return second;
            }
            if (second == NA.Val)
            {
                return first;
            }
            return Math.Max(first, second);
        }
    }
}
