/*
 * Emits a running maximum of the "Value" series. The maximum is kept in _lastValue and carries
 * over from one TransformRT call to the next. The constructor's value acts as a floor: seeded with
 * 0, inputs -3, 2 and -1 give 0, 2 and 2.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using BelreVo.Platform.Application.ICS.Utilities;

namespace BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data.Transformation
{
    public class MaxTransformation<T1>  : IIntradayTransformation
    {
        /// <summary>
        /// Running maximum across every batch seen by this instance, so outputs depend on the order
        /// of calls.
        /// </summary>
        private double _lastValue = default(double);


        public DataPoint[] TransformRT(IDictionary<string, DataPoint[]> rtTicksIn)
        {
            Contract.Requires(rtTicksIn != null);

            var ticksIn = rtTicksIn["Value"];

            var ticksOut = new DataPoint[ticksIn.Length];
            for (var i = 0; i < ticksIn.Length; i++)
            {
                var dp = ticksIn[i];
                double y;
                if (dp.Y.Value == NA.Val)
                {
                    // An NA input does not stay NA; it emits the current running maximum at that
                    // point's X.
                    y = _lastValue;
                }
                else
                {
                    var yIn = dp.Y.ValueAs<double>();
                    y = _lastValue = Math.Max(_lastValue, yIn);
                }
                ticksOut[i] = new DataPoint(dp.X, NaConvert.ChangeType(y, dp.Y.Value.GetType()));
            }
            return ticksOut;
        }

        public IIntradayTransformation Copy()
        {
            // The copy starts from the current running maximum rather than the original seed.
            return new MaxTransformation<T1>(NaConvert.Convert<T1>(_lastValue));
        }

        public MaxTransformation(T1 lastValue)
        {
            _lastValue = NaConvert.Convert<double>(lastValue);
        }
    }
}
