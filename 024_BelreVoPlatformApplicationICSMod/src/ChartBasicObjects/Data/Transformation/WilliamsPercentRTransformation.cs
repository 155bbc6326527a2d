/*
 * Computes Williams %R on a realtime stream from matching High, Low and Price series. TransformRT
 * walks the three arrays in step. TransformDataPoint drops ticks that have NA values or mismatched
 * timestamps, and CalculateDataPoint keeps a rolling window of high/low pairs, replacing the
 * newest pair when a timestamp repeats outside append mode. The last timestamp, the record count
 * and the window live in the instance and persist across calls, so one instance must see its ticks
 * in time order. Copy starts a fresh instance with the same period and append flag but no history.
 */
namespace BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data.Transformation
{
    using System;
    using BelreVo.Platform.Application.ICS.Extensions.DoubleExtensions;
    using BelreVo.Platform.Application.ICS.Utilities;

    using System.Collections.Generic;
    using System.Diagnostics.Contracts;
    using System.Linq;
    
    public class WilliamsPercentRTransformation : IIntradayTransformation
    {
        public const string Id = "Williams Percent R";
        #region constants

        private const string HighKey = "High";
        private const string LowKey = "Low";
        private const string PriceKey = "Price";

        #endregion
        #region fields
        private readonly int _williamsPercentRPeriod;
        private readonly bool _append;
        /// <summary>
        /// Timestamp of the most recent record; ticks older than it are discarded.
        /// </summary>
        private DateTime _lastProccessedDateTime;
        /// <summary>
        /// Number of records seen. It is compared with the period to decide when real output starts
        /// and when the window starts sliding.
        /// </summary>
        private int _count;
        /// <summary>
        /// Window of (high, low) pairs, oldest first. Once the count passes the period, each new
        /// record drops the oldest pair, so the window holds exactly period pairs.
        /// </summary>
        private readonly LinkedList<Tuple<double, double>> _cachedHighLow;

        /// <summary>
        /// Transforms the RT ticks.
        /// </summary>
        /// <param name="rtTicksIn">The rt ticks in.</param>
        /// <returns></returns>
        public DataPoint[] TransformRT(IDictionary<string, DataPoint[]> rtTicksIn)
        {
            Contract.Requires(rtTicksIn.ContainsKey(HighKey));
            Contract.Requires(rtTicksIn.ContainsKey(LowKey));
            Contract.Requires(rtTicksIn.ContainsKey(PriceKey));
            Contract.Requires(rtTicksIn != null);

            DataPoint[] highTicks = rtTicksIn[HighKey];
            DataPoint[] lowTicks = rtTicksIn[LowKey];
            DataPoint[] priceTicks = rtTicksIn[PriceKey];

            int length = priceTicks.Length;
            Contract.Assert(highTicks.Length == length);
            Contract.Assert(lowTicks.Length == length);
         
            // Sized for length but may end up shorter, because rejected ticks are skipped rather
            // than emitted as NA.
            var results = new List<DataPoint>(length);
            DataPoint dataPoint, highTick, lowTick;
            for (int i = 0; i < length; i++)
            {
                dataPoint = priceTicks[i];
                highTick = highTicks[i];
                lowTick = lowTicks[i];
                // dataPoint doubles as the out variable. When a tick is rejected, nothing is added
                // for it.
                if (TransformDataPoint(dataPoint, highTick, lowTick, out dataPoint))
                {
                    results.Add(dataPoint);
                }                
            }

            return results.ToArray();
        }

        public IIntradayTransformation Copy()
        {
            return new WilliamsPercentRTransformation(this._williamsPercentRPeriod, this._append);
        }
        #endregion
        #region constructor

        /// <summary>
        /// Initializes a new instance of the <see cref="WilliamsPercentRTransformation"/> class.
        /// </summary>
        /// <param name="wprPeriod">The wpr period.</param>
        public WilliamsPercentRTransformation(int wprPeriod, bool append = false)
        {
            Contract.Requires(wprPeriod > 0);
            this._williamsPercentRPeriod = wprPeriod;
            this._append = append;
            // NA cast to DateTime marks that no record has been processed yet.
            _lastProccessedDateTime = (DateTime)NA.Val;
            _count = 0;
            _cachedHighLow = new LinkedList<Tuple<double, double>>();
        }

        #endregion
        
        #region private methods

        private bool TransformDataPoint(DataPoint pricePoint, DataPoint highPoint, DataPoint lowPoint, out DataPoint outTick)
        {
            outTick = null;

            // Data Points time values Verification
            DateTime priceDateTime = pricePoint.X.ValueAs<DateTime>();
            DateTime highDateTime = highPoint.X.ValueAs<DateTime>();
            DateTime lowDateTime = lowPoint.X.ValueAs<DateTime>();
            // All three points must share one valid timestamp. Otherwise the tick is dropped and
            // no state changes.
            if (priceDateTime == NA.Val ||
                highDateTime == NA.Val ||
                lowDateTime == NA.Val ||
                lowDateTime != priceDateTime ||
                highDateTime != priceDateTime)
            {
                return false;
            }

            double priceValue = pricePoint.Y.ValueAs<double>();
            double highValue = highPoint.Y.ValueAs<double>();
            double lowValue = lowPoint.Y.ValueAs<double>();
            if (priceValue == NA.Val ||
                highValue == NA.Val ||
                lowValue == NA.Val)
            {
                return false;
            }

            return CalculateDataPoint(priceDateTime, priceValue, highValue, lowValue, out outTick);
        }

        private bool CalculateDataPoint(
            DateTime tickDateTime,
            double priceValue,
            double highValue,
            double lowValue,
            out DataPoint outTick)
        {
            Contract.Requires(tickDateTime != NA.Val);
            Contract.Requires(priceValue != NA.Val);
            Contract.Requires(highValue != NA.Val);
            Contract.Requires(lowValue != NA.Val);
            outTick = null;

            // A later timestamp is always a new record. An equal one is new only in append mode;
            // otherwise it revises the latest record. Example with append false: two ticks at
            // 10:00 leave count at 1, and the second tick's pair replaces the first.
            bool isNewRecord = _lastProccessedDateTime < tickDateTime || 
                (_lastProccessedDateTime == tickDateTime && _append);

            // We have already processed a record
            // Additional record received
            if (isNewRecord)
            {
                _count += 1;
                _lastProccessedDateTime = tickDateTime;
            }
            else if (_lastProccessedDateTime > tickDateTime)
            {
                // Out-of-order ticks are ignored and leave the window unchanged.
                return false;
            }

            if (!isNewRecord)
            {
                // We are replacing the last record
                _cachedHighLow.RemoveLast();
            }

            // Update cache
            _cachedHighLow.AddLast(new Tuple<double, double>(highValue, lowValue));

            // Example with period 3: the fourth new record makes count 4. The list briefly holds 4
            // pairs, and removing the oldest brings it back to 3.
            if (_count > _williamsPercentRPeriod && isNewRecord)
            {
                _cachedHighLow.RemoveFirst();
            }

            // During warm-up each accepted tick still yields a point, with an NA value, so the
            // output keeps one entry per accepted tick.
            if (_count < _williamsPercentRPeriod)
            {
                // Not enough points to construct first record
                outTick = new DataPoint(tickDateTime, NA.NAFromT<double>());
            }
            else
            {
                double result = CalculateResult(priceValue);
                outTick = new DataPoint(tickDateTime, result);
            }

            return true;
        }

        /// <summary>
        /// Calculate %R based on the cached data
        /// </summary>
        /// <param name="price">The latest price to use in calculation</param>
        /// <returns>The calculated value</returns>
        private double CalculateResult(double price)
        {
            Contract.Requires(_cachedHighLow.Count == _williamsPercentRPeriod);

            // Highest high and lowest low over the whole window.
            double hi = _cachedHighLow.Select(x => x.Item1).Max();
            double lo = _cachedHighLow.Select(x => x.Item2).Min();

            double top = hi - price;
            double bottom = hi - lo;
            double result;
            // A flat range (bottom 0) yields NA instead of a division by zero; a close at the
            // high (top 0) yields 0.
            if (bottom.AlmostEqual(0))
            {
                result = NA.Val;
            }
            else if (top.AlmostEqual(0))
            {
                result = 0;
            }
            else
            {
                // Example: hi 50, lo 40 and price 42 give top 8 and bottom 10, so the result is
                // -80. A price equal to the window low gives -100.
                result = -100 * top / bottom;
            }

            return result;
        }

        #endregion
    }
}
