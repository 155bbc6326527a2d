/*
 * Produces the average directional index. Each bar's DX, derived from the smoothed directional
 * movement supplied by the base class, is averaged over AdxSmoothing bars and then carried forward
 * with Wilder smoothing. DX values exist from bar AdxSmoothing + 1, so the first ADX appears at
 * bar 2 * AdxSmoothing.
 */
using BelreVo.Platform.Application.ICS.Extensions.DoubleExtensions;
using BelreVo.Platform.Application.ICS.Utilities;
using System;
using System.Collections.Generic;
using System.Linq;

namespace BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data.Transformation
{
    /// <summary>
    ///https://www.incrediblecharts.com/indicators/average_directional_index.php
    /// </summary>
    public class AverageDirectionIndexTransformation : AverageDirectionIndexBaseTransformation
    {
        public const string Id = "ADX";
        private readonly LinkedList<double> _cachedDx;
        private double _previousResult;
        private double _currenResult;

        public override IIntradayTransformation Copy()
        {
            return new AverageDirectionIndexTransformation(AdxSmoothing, Append);
        }

        public AverageDirectionIndexTransformation(int adxSmoothing, bool append)
            : base(adxSmoothing, append)
        {
            _cachedDx = new LinkedList<double>();
        }

        protected override double CalculateResult(DateTime dt, TrvUpDown smoothed, bool newTick)
        {
            var dx = CalculateDx(smoothed);
            // Up to bar DoubleSmoothing the DX values are cached, a revision replacing the last
            // one. With AdxSmoothing = 3, DX starts at bar 4, bars 4 and 5 return NA, and bar 6
            // returns the mean of the DX from bars 4, 5 and 6.
            if (DoubleSmoothing >= Count)
            {
                // ADX needs adxSmoothing DX values to calculate the first point
                if (!newTick)
                {
                    _cachedDx.RemoveLast();
                }
                _cachedDx.AddLast(dx);

                if (Count < DoubleSmoothing)
                {
                    return NA.Val;
                }

                // IMPORTANT: after this split _previousResult is used to calculate result
                System.Diagnostics.Contracts.Contract.Assert(_cachedDx.Count == AdxSmoothing);
                _currenResult = _cachedDx.Average();
                return _currenResult;
            }

            // A revision recomputes from the same previous ADX; with AdxSmoothing 3, previous 30
            // and DX 45, the result is (60 + 45) / 3 = 35.
            if (newTick)
            {
                _previousResult = _currenResult;
            }
            _currenResult = (_previousResult*(AdxSmoothing - 1) + dx)/AdxSmoothing;
            return _currenResult;
        }

        private double CalculateDx(TrvUpDown smoothed)
        {
            double dx = NA.Val;

            var trv = smoothed.Trv;
            var up = smoothed.Up;
            var down = smoothed.Down;
            // A zero true range yields DX 0 instead of dividing by zero.
            if (trv.AlmostEqual(0))
            {
                dx = 0;
            }
            else
            {
                // DX is the gap between the two directional indicators over their sum, in percent:
                // DI+ 30 and DI- 10 give 20 / 40 * 100 = 50.
                var diPositive = up/trv*100;
                var diNegative = down/trv*100;
                var dyNum = Math.Abs(diPositive - diNegative);
                // If both direction values are 0, this is 0 and DX counts as 0.
                var dyDen = diPositive + diNegative;
                dx = dyDen.AlmostEqual(0) ? 0 : dyNum/dyDen*100;
            }

            return dx;
        }
    }
}
