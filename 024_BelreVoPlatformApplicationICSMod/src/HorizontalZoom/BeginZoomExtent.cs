using System.Collections.Generic;
using System.Linq;
using BelreVo.Platform.Application.ICS.Model.Drawings;
using BelreVo.Platform.Application.ICS.Utilities;

namespace BelreVo.Platform.Application.ICS.Model.HorizontalZoom
{
    /// <summary>
    /// One edge of the zoom window, with a flag saying whether it is pinned to the first axis
    /// value.
    /// </summary>
    internal class BeginZoomExtent : ZoomExtent
    {
        /// <summary>
        /// Stuck only when the value lies before the first axis value. If the axis value cannot be
        /// converted to the value's type (the result is NA), this returns false rather than
        /// comparing across types.
        /// </summary>
        internal static bool ShouldBeStuck(DataPointComponent value, DataPointComponent firstAxisValue)
        {
            var firstAxisValueMatchedType = NaConvert.ChangeType(firstAxisValue.Value, value.Value.GetType());

            if (NA.Val == firstAxisValueMatchedType)
                return false;

            return value.Value.CompareTo(firstAxisValueMatchedType) < 0;
        }

        /// <summary>
        /// The stuck flag is derived here from the value itself, so a value earlier than the data's
        /// start becomes pinned to the start.
        /// </summary>
        public static BeginZoomExtent Create(DataPointComponent deNormalizedValue, DataPointComponent firstAxisValue)
        {
            return new BeginZoomExtent(deNormalizedValue, ShouldBeStuck(deNormalizedValue, firstAxisValue));
        }

        internal BeginZoomExtent(DataPointComponent value, bool isStuck)
            : base(value, isStuck)
        {
        }

        /// <summary>
        /// Sticky beginning means that we will choose the smallest possible zoom.
        /// This will be the first occurrence of the plot data.
        /// If using an indexed axis, this will be zero.
        /// </summary>
        public override object GetStickyValue(IEnumerable<object> axisValues, bool axisTreatsDataAsIndexValues)
        {
            // An indexed axis pins to index 0. Otherwise it pins to the first axis value, and an
            // empty sequence gives an empty string. The result is always returned as a string.
            var stickyValue = axisTreatsDataAsIndexValues ? 0 : axisValues.FirstOrDefault() ?? string.Empty;
            return stickyValue.ToString();
        }
    }
}
