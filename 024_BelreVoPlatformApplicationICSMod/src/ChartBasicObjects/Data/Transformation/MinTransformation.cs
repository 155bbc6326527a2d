/*
 * Emits a running minimum of the "Value" series. The minimum is kept in _lastValue and carries
 * over across TransformRT calls. NA inputs emit the current minimum. A seed equal to NA.Val means
 * no minimum yet, so the first real value replaces it.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using BelreVo.Platform.Application.ICS.Utilities;

namespace BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data.Transformation
{
    public class MinTransformation<T1> : IIntradayTransformation
    {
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
                    // Before any real value arrives, this can still be the NA.Val seed, which is
                    // then converted and emitted as the point's Y.
                    y = _lastValue;
                }
                else
                {
                    var yIn = dp.Y.ValueAs<double>();
                    // When the stored minimum equals NA.Val, the input is taken as is instead of
                    // being compared. Otherwise, for example, a stored 5 and an input 3 give 3,
                    // and a stored 3 and an input 8 stay 3.
                    y = _lastValue = _lastValue == NA.Val
                        ? yIn
                        : Math.Min(_lastValue, yIn);
                }
                ticksOut[i] = new DataPoint(dp.X, NaConvert.ChangeType(y, dp.Y.Value.GetType()));
            }
            return ticksOut;
        }

        public IIntradayTransformation Copy()
        {
            // The copy continues from the current running minimum, not from the original seed.
            return new MinTransformation<T1>(NaConvert.Convert<T1>(_lastValue));
        }

        public MinTransformation(T1 lastValue)
        {
            _lastValue = NaConvert.Convert<double>(lastValue);
        }
    }
}
