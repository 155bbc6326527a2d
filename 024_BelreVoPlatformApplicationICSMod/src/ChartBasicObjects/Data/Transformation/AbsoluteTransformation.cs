/*
 * Passes realtime ticks through unchanged. TransformRT copies the "Value" series element by
 * element into a new array, and Copy returns a fresh instance because there is no state to carry
 * over.
 */
namespace BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data.Transformation
{
    using System.Collections.Generic;
    using System.Diagnostics.Contracts;

    internal class AbsoluteTransformation : IIntradayTransformation
    {
        public DataPoint[] TransformRT(IDictionary<string, DataPoint[]> rtTicksIn)
        {
            Contract.Requires(rtTicksIn != null);
            DataPoint[] ticks = rtTicksIn["Value"];
            // A new array is returned, so the caller owns it; the DataPoint objects in it are the
            // same references as the input's.
            DataPoint[] results = new DataPoint[ticks.Length];
            for (int index = 0; index < ticks.Length; index++)
            {
                results[index] = ticks[index];
            }
            return results;
        }
        public IIntradayTransformation Copy()
        {
            return new AbsoluteTransformation();
        }
    }
}
