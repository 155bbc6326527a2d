using System.Collections.Generic;
using System.Linq;
using BelreVo.Platform.Application.ICS.Model.Drawings;
using BelreVo.Platform.Application.ICS.Utilities;

namespace BelreVo.Platform.Application.ICS.Model.HorizontalZoom
{
    /// <summary>
    /// The end edge of the zoom window, with a flag saying whether it is pinned to the last axis
    /// value.
    /// </summary>
    internal class EndZoomExtent : ZoomExtent
    {
        /// <summary>
        /// Stuck only when the value lies past the last axis value. If the converted axis value is
        /// NA, this returns false and no comparison is made.
        /// </summary>
        internal static bool ShouldBeStuck(DataPointComponent value, DataPointComponent lastAxisValue)
        {
            var lastAxisValueMatchedType = NaConvert.ChangeType(lastAxisValue.Value, value.Value.GetType());

            if (NA.Val == lastAxisValueMatchedType)
                return false;

            return value.Value.CompareTo(lastAxisValueMatchedType) > 0;
        }

        /// <summary>
        /// The stuck flag is derived from the value, so an end beyond the data's last value becomes
        /// pinned to the end.
        /// </summary>
        public static EndZoomExtent Create(DataPointComponent deNormalizedValue, DataPointComponent lastAxisValue)
        {
            return new EndZoomExtent(deNormalizedValue, ShouldBeStuck(deNormalizedValue, lastAxisValue));
        }

        internal EndZoomExtent(DataPointComponent value, bool isStuck)
            : base(value, isStuck)
        {
        }

        /// <summary>
        /// Sticky ending means that we will choose the largest possible zoom.
        /// This will be the last occurrence of the plot data.
        /// If using an indexed axis, this will be the count of values minus 1 (for zero-indexed).
        /// </summary>
        public override object GetStickyValue(IEnumerable<object> axisValues, bool axisTreatsDataAsIndexValues)
        {
            // With an indexed axis of 5 values this gives "4". With 0 values it gives "-1", so
            // callers must not treat that as a valid index. Enumerating the sequence twice with
            // Count and LastOrDefault is avoided because only one branch runs.
            var stickyValue = axisTreatsDataAsIndexValues ? checked(axisValues.Count() - 1) : axisValues.LastOrDefault() ?? string.Empty;
            return stickyValue.ToString();
        }
    }
}
