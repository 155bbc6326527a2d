/*
 * Computes a Wilder-style directional movement indicator tick by tick from matching Price, High
 * and Low series, keeping state across calls so each real-time batch continues the previous one.
 * TransformRT walks the three arrays by index and TransformDataPoint drops unusable ticks.
 * CalculateDataPoint then decides whether a tick opens a new bar or revises the current one, and
 * feeds OriginalTrvUpDownCalculator and then SmoothedTrvUpDownCalculator. Subclasses supply
 * CalculateResult, which turns the smoothed true range and up/down movement into the output value.
 */
using BelreVo.Platform.Application.ICS.Extensions.DoubleExtensions;
using BelreVo.Platform.Application.ICS.Utilities;
using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;

namespace BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data.Transformation
{
    public abstract class AverageDirectionIndexBaseTransformation : IIntradayTransformation
    {
        // NOTE: since properties of classes are NOT good for contract attributes
        private const string HighKey = "High";
        private const string LowKey = "Low";
        private const string PriceKey = "Price";
        public const string AdxSmoothingKey = "ADX Smoothing";

        /// <summary>
        /// Time of the newest accepted bar; ticks earlier than it are dropped and ticks equal to it
        /// revise that bar unless Append is set.
        /// </summary>
        private DateTime _lastProccessedDateTime;

        /// <summary>
        /// IMPORTANT: From this point the result will be calculated based on previous one instead.
        /// </summary>
        protected readonly int AdxSmoothing;
        /// <summary>
        /// AdxSmoothing * 2
        /// </summary>
        protected readonly int DoubleSmoothing;
        /// <summary>
        /// When true, a tick with the same time as the last bar counts as a new bar instead of
        /// replacing it.
        /// </summary>
        protected readonly bool Append;
        /// <summary>
        /// Number of bars seen so far; it drives the warm-up thresholds here and in subclasses.
        /// </summary>
        protected int Count;

        private readonly OriginalTrvUpDownCalculator _origTrvUpDownCalc;
        private readonly SmoothedTrvUpDownCalculator _smoothedUpDownCalc;

        protected AverageDirectionIndexBaseTransformation(int adxSmoothing, bool append)
        {
            Contract.Requires(adxSmoothing > 0);
            AdxSmoothing = adxSmoothing;
            DoubleSmoothing = adxSmoothing * 2;
            Append = append;
            Count = 0;
            _lastProccessedDateTime = NA.Val;

            _origTrvUpDownCalc = new OriginalTrvUpDownCalculator();
            _smoothedUpDownCalc = new SmoothedTrvUpDownCalculator(adxSmoothing);
        }

        public abstract IIntradayTransformation Copy();

        /// <summary>
        /// Skipped ticks produce no output point, so the result can be shorter than the input; the
        /// three arrays must have equal length and are paired by index.
        /// </summary>
        public DataPoint[] TransformRT(IDictionary<string, DataPoint[]> rtTicksIn)
        {
            Contract.Requires(rtTicksIn.ContainsKey(HighKey));
            Contract.Requires(rtTicksIn.ContainsKey(LowKey));
            Contract.Requires(rtTicksIn.ContainsKey(PriceKey));
            Contract.Requires(rtTicksIn != null);

            var highTicks = rtTicksIn[HighKey];
            var lowTicks = rtTicksIn[LowKey];
            var priceTicks = rtTicksIn[PriceKey];
            int length = priceTicks.Length;
            Contract.Assert(highTicks.Length == length);
            Contract.Assert(lowTicks.Length == length);

            var res = new List<DataPoint>(length);

            for (var i = 0; i < length; ++i)
            {
                DataPoint priceTick = priceTicks[i];
                DataPoint highTick = highTicks[i];
                DataPoint lowTick = lowTicks[i];

                DataPoint outTick;
                if (TransformDataPoint(priceTick, highTick, lowTick, out outTick))
                {
                    res.Add(outTick);
                }
            }
            return res.ToArray();
        }

        /// <summary>
        /// Called only once at least AdxSmoothing + 1 bars exist; newTick tells whether dt starts a
        /// new bar or revises the last one.
        /// </summary>
        protected abstract double CalculateResult(DateTime dt, TrvUpDown smoothed, bool newTick);

        /// <summary>
        /// Returns false, leaving outTick null, when any of the three times is NA, the times
        /// differ, or any value is NA.
        /// </summary>
        private bool TransformDataPoint(DataPoint pricePoint, DataPoint highPoint, DataPoint lowPoint, out DataPoint outTick)
        {
            outTick = null;

            var priceDate = pricePoint.X.ValueAs<DateTime>();
            var highDate = highPoint.X.ValueAs<DateTime>();
            var lowDate = lowPoint.X.ValueAs<DateTime>();

            if (priceDate == NA.Val || highDate == NA.Val || lowDate == NA.Val ||
                lowDate != priceDate || highDate != priceDate)
            {
                return false;
            }

            var price = pricePoint.Y.ValueAs<double>();
            var high = highPoint.Y.ValueAs<double>();
            var low = lowPoint.Y.ValueAs<double>();
            if (price == NA.Val || high == NA.Val || low == NA.Val)
            {
                return false;
            }

            return CalculateDataPoint(priceDate, price, high, low, out outTick);
        }

        private bool CalculateDataPoint(DateTime tickDateTime, double priceValue, double highValue, double lowValue, out DataPoint outTick)
        {
            Contract.Requires(tickDateTime != NA.Val);
            Contract.Requires(priceValue != NA.Val);
            Contract.Requires(highValue != NA.Val);
            Contract.Requires(lowValue != NA.Val);
            outTick = null;

            // A same-time tick without Append is not new and falls through to overwrite the
            // current bar in both calculators, which keep their previous state so the bar is
            // recomputed from the same base.
            var newTick = _lastProccessedDateTime < tickDateTime || (_lastProccessedDateTime == tickDateTime && Append);
            if (newTick)
            {
                ++Count;
                _lastProccessedDateTime = tickDateTime;
            }
            else if (_lastProccessedDateTime > tickDateTime)
            {
                // Late ticks are ignored; Count and both calculators stay unchanged.
                return false;
            }

            _origTrvUpDownCalc.PushNewData(new PriceHighLow(priceValue, highValue, lowValue), newTick);
            // The first bar has no previous price, high or low to compare with, so no true range
            // or movement can be formed yet.
            if (Count == 1)
            {
                // first data point has undefined result
                outTick = new DataPoint(tickDateTime, NA.NAFromT<double>());
                return true;
            }

            var orig = _origTrvUpDownCalc.GetTrvUpDown();
            _smoothedUpDownCalc.PushNewData(orig, newTick);
            // Bars 2 to AdxSmoothing only fill the smoothing cache. With AdxSmoothing = 3, bars 2
            // and 3 return NA and bar 4 is the first to get a result, built from the values of
            // bars 2, 3 and 4.
            if (Count < AdxSmoothing + 1)
            {
                // second original data point has undefined result
                outTick = new DataPoint(tickDateTime, NA.NAFromT<double>());
                return true;
            }

            var smoothed = _smoothedUpDownCalc.GetSmoothed(Count);
            var result = CalculateResult(tickDateTime, smoothed, newTick);
            outTick = new DataPoint(tickDateTime, result);
            return true;
        }

        #region Private/Protected implementatino classes

        protected class PriceHighLow
        {
            public PriceHighLow(double price, double high, double low)
            {
                Price = price;
                High = high;
                Low = low;
            }

            public double Price { get; private set; }
            public double High { get; private set; }
            public double Low { get; private set; }
        }

        /// <summary>
        /// trv - True Range Value
        /// </summary>
        protected class TrvUpDown
        {
            public TrvUpDown(double trv, double up, double down)
            {
                Trv = trv;
                Up = up;
                Down = down;
            }

            public double Trv { get; private set; }
            public double Up { get; private set; }
            public double Down { get; private set; }
        }

        /// <summary>
        /// Holds the current and previous bar and derives true range and directional movement from
        /// them; both start as NA, and results for the first bar are never used.
        /// </summary>
        protected class OriginalTrvUpDownCalculator
        {
            private PriceHighLow _previous;
            private PriceHighLow _current;

            public OriginalTrvUpDownCalculator()
            {
                _current = _previous = new PriceHighLow(NA.Val, NA.Val, NA.Val);
            }

            /// <summary>
            /// Only a new bar moves current into previous; a revision replaces current alone, so
            /// the comparison stays against the same earlier bar.
            /// </summary>
            public void PushNewData(PriceHighLow phl, bool newTick)
            {
                if (newTick)
                {
                    _previous = _current;
                }
                _current = phl;
            }

            public TrvUpDown GetTrvUpDown()
            {
                // True range is the largest of the bar's own range and the distances from its high
                // and low to the previous price.
                var trv = (new[]
                {
                    Math.Abs(_current.High - _current.Low),
                    Math.Abs(_current.High - _previous.Price),
                    Math.Abs(_current.Low - _previous.Price),
                }).Max();

                // Only the larger movement counts, and only if positive; equal movements give zero
                // for both. For example previous high 10, low 8, price 9 and current high 11, low
                // 8.5 give true range max(2.5, 2, 0.5) = 2.5, up 1 and down 0.
                var upCandidate = _current.High - _previous.High;
                var downCandidate = _previous.Low - _current.Low;
                var up = upCandidate > downCandidate
                    ? Math.Max(0, upCandidate)
                    : 0;
                var down = upCandidate < downCandidate
                    ? Math.Max(0, downCandidate)
                    : 0;

                return new TrvUpDown(trv, up, down);
            }
        }

        /// <summary>
        /// See https://www.incrediblecharts.com/indicators/directional_movement_index.php
        /// Acronym of True Range Value, Up then Down
        /// </summary>
        protected class SmoothedTrvUpDownCalculator
        {
            /// <summary>
            /// Raw values for the warm-up bars, later only the latest few.
            /// </summary>
            private readonly LinkedList<TrvUpDown> _originalCachedTrvUpDown;
            private readonly int _adxSmoothing;
            private TrvUpDown _previousSmoothed;
            private TrvUpDown _currentSmoothed;

            public SmoothedTrvUpDownCalculator(int adxSmoothing)
            {
                _originalCachedTrvUpDown = new LinkedList<TrvUpDown>();
                _adxSmoothing = adxSmoothing;
                _previousSmoothed = _currentSmoothed = new TrvUpDown(NA.Val, NA.Val, NA.Val);
            }

            /// <summary>
            /// A revision replaces the last cached raw value; a new bar makes the current smoothed
            /// value the base for the next step.
            /// </summary>
            public void PushNewData(TrvUpDown original, bool newTick)
            {
                if (!newTick)
                {
                    _originalCachedTrvUpDown.RemoveLast();
                }

                _originalCachedTrvUpDown.AddLast(original);
                if (newTick)
                {
                    _previousSmoothed = _currentSmoothed;
                }
            }

            public TrvUpDown GetSmoothed(int count)
            {
                Contract.Assert(count >= _adxSmoothing + 1);
                // On the first eligible bar the smoothed values are plain sums of the AdxSmoothing
                // cached raw values.
                if (count == _adxSmoothing + 1)
                {
                    _currentSmoothed = CalculateInitialSmoothing();
                }
                else
                {
                    // After the initial sum only the last cached value is read, so older entries
                    // are dropped to keep the list short.
                    if (_originalCachedTrvUpDown.Count >= 3)
                    {
                        _originalCachedTrvUpDown.RemoveFirst();
                    }

                    var newVal = _originalCachedTrvUpDown.Last.Value;
                    var prev = _previousSmoothed;
                    // Wilder smoothing: the previous sum less one AdxSmoothing-th of itself plus
                    // the new raw value; with AdxSmoothing 3, previous Trv 6 and new Trv 2 this
                    // gives 6 - 2 + 2 = 6.
                    var trv = prev.Trv - prev.Trv/_adxSmoothing + newVal.Trv;
                    var up = prev.Up - prev.Up/_adxSmoothing + newVal.Up;
                    var down = prev.Down - prev.Down/_adxSmoothing + newVal.Down;
                    _currentSmoothed = new TrvUpDown(trv, up, down);
                }

                return _currentSmoothed;
            }

            private TrvUpDown CalculateInitialSmoothing()
            {
                Contract.Requires(_originalCachedTrvUpDown.Count == _adxSmoothing);
                var trv = _originalCachedTrvUpDown.Select(x => x.Trv).Sum();
                var up = _originalCachedTrvUpDown.Select(x => x.Up).Sum();
                var down = _originalCachedTrvUpDown.Select(x => x.Down).Sum();
                return new TrvUpDown(trv, up, down);
            }
        }

        #endregion
    }
}
