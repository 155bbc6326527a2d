/*
 * Divides every non-NA value of the "Value" series in a real-time tick batch by a fixed divisor.
 * The divisor is fixed at construction as a double. NA points pass through unchanged, and each
 * quotient is converted back to the runtime type of the incoming Y value.
 */
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using BelreVo.Platform.Application.ICS.Extensions.DoubleExtensions;
using BelreVo.Platform.Application.ICS.Utilities;

namespace BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data.Transformation
{
    public class DivideTransformation<T1>  : IIntradayTransformation
    {
        private readonly double _divisor;


        public DataPoint[] TransformRT(IDictionary<string, DataPoint[]> rtTicksIn)
        {
            Contract.Requires(rtTicksIn != null);

            DataPoint[] ticksIn = rtTicksIn["Value"];

            DataPoint[] ticksOut = new DataPoint[ticksIn.Length];
            for (int i = 0; i < ticksIn.Length; i++)
            {
                DataPoint dp = ticksIn[i];
                if (dp.Y.Value == NA.Val)
                {
                    ticksOut[i] = dp;
                }
                else
                {
                    // The constructor's assertion is the only guard against a near-zero divisor;
                    // nothing is checked here.
                    var y = dp.Y.ValueAs<double>() / _divisor;
                    ticksOut[i] = new DataPoint(dp.X, NaConvert.ChangeType(y, dp.Y.Value.GetType()));
                }
            }
            return ticksOut;
        }

        public IIntradayTransformation Copy()
        {
            // The stored double divisor is converted back to T1 because that is the only type the
            // constructor takes.
            return new DivideTransformation<T1>(NaConvert.Convert<T1>(_divisor));
        }

        public DivideTransformation(T1 divisor)
        {
            _divisor = NaConvert.Convert<double>(divisor);
            // Rejects a divisor that AlmostEqual treats as zero, so no later TransformRT call
            // divides by (nearly) zero.
            Contract.Assert(!_divisor.AlmostEqual(0.0));
        }
    }
}
