/*
 * Adds a fixed offset to every non-NA value of the "Value" series in a real-time tick batch. NA
 * points pass through unchanged, and each result keeps the X of its input. The offset is held as a
 * double, whatever T1 is.
 */
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using BelreVo.Platform.Application.ICS.Utilities;

namespace BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data.Transformation
{
    public class AddTransformation<T1>  : IIntradayTransformation
    {
        private readonly double _toAdd;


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
                    // The sum is computed in double. It is then converted back through
                    // NaConvert.ChangeType to the runtime type of the incoming Y, so output values
                    // keep their input point's value type.
                    var y = ticksIn[i].Y.ValueAs<double>() + _toAdd;
                    ticksOut[i] = new DataPoint(dp.X, NaConvert.ChangeType(y, dp.Y.Value.GetType()));
                }
            }
            return ticksOut;
        }

        public IIntradayTransformation Copy()
        {
            // The constructor only accepts T1, so the stored double offset is converted back to T1
            // to build an equivalent instance.
            return new AddTransformation<T1>(NaConvert.Convert<T1>(_toAdd));
        }

        public AddTransformation(T1 toAdd)
        {
            _toAdd = NaConvert.Convert<double>(toAdd);
        }
    }
}
