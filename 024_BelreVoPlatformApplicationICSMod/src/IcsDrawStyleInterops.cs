namespace BelreVo.Platform.Application.ICS.Model
{
    using BelreVo.Interop.WelleDor;

    /// <summary>
    /// Interoperability functions to and from FDS-Chart and FDS Data Service to ICS functionality.
    /// </summary>
    public static class IcsDrawStyleInterops
    {
        /// <summary>
        /// Converts an ICS_Chart draw style to a <see cref="IcsDrawStyle"/> draw style.
        /// </summary>
        /// <param name="drawStyle">The FDS-Chart draw style to convert.</param>
        /// <returns>The ICS draw style equivalent.</returns>
        public static IcsDrawStyle ConvertFromFdsChartDrawStyleToIcsDrawStyle(DrawStyle drawStyle)
        {
            return new IcsDrawStyle(DrawStyleCategoryHelper.GetDrawStyleCategoryFromFdsChartDrawStyle(drawStyle), drawStyle);
        }

        /// <summary>
        /// Attempts to convert an ICS_Chart draw style to a <see cref="IcsDrawStyle"/> draw style.
        /// </summary>
        /// <param name="drawStyle">The draw style to convert.</param>
        /// <param name="icsDrawStyle">The <see cref="IcsDrawStyle"/> draw style.</param>
        /// <returns>True if it could convert false otherwise.</returns>
        public static bool TryConvertFromFdsChartDrawStyleToIcsDrawStyle(string drawStyle, out IcsDrawStyle icsDrawStyle)
        {
            long drawStyleId;
            // Rejects null, blank and non-numeric text before parsing; values such as "-1" still
            // parse.
            if (!string.IsNullOrWhiteSpace(drawStyle) && long.TryParse(drawStyle, out drawStyleId))
            {
                return TryConvertFromFdsChartDrawStyleToIcsDrawStyle(drawStyleId, out icsDrawStyle);
            }

            icsDrawStyle = null;
            return false;
        }

        /// <summary>
        /// Attempts to convert an ICS_Chart draw style to a <see cref="IcsDrawStyle"/> draw style.
        /// </summary>
        /// <param name="drawStyleId">The draw style id to convert.</param>
        /// <param name="icsDrawStyle">The <see cref="IcsDrawStyle"/> draw style.</param>
        /// <returns>True if it could convert false otherwise.</returns>
        public static bool TryConvertFromFdsChartDrawStyleToIcsDrawStyle(long drawStyleId, out IcsDrawStyle icsDrawStyle)
        {
            // Out-of-range ids return false here instead of overflowing in the checked cast below.
            if (drawStyleId < int.MinValue || drawStyleId > int.MaxValue)
            {
                icsDrawStyle = null;
                return false;
            }

            int drawStyleIdAsInt = checked((int)drawStyleId);
            // Only named enum values pass, so an int that is in range but not a member is refused.
            if (!System.Enum.IsDefined(typeof(DrawStyle), drawStyleIdAsInt))
            {
                icsDrawStyle = null;
                return false;
            }

            var drawStyle = (DrawStyle)System.Enum.ToObject(typeof(DrawStyle), drawStyleId);
            icsDrawStyle = ConvertFromFdsChartDrawStyleToIcsDrawStyle(drawStyle);
            return true;
        }

        /// <summary>
        /// Attempts to convert an ICS_Chart draw style to a <see cref="IcsDrawStyle"/> draw style.
        /// </summary>
        /// <param name="drawStyleId">The draw style id to convert.</param>
        /// <param name="icsDrawStyle">The <see cref="IcsDrawStyle"/> draw style.</param>
        /// <returns>True if it could convert false otherwise.</returns>
        public static bool TryConvertFromFdsChartDrawStyleToIcsDrawStyle(int drawStyleId, out IcsDrawStyle icsDrawStyle)
        {
            // Widening to long is lossless, so every check happens in the long overload.
            return TryConvertFromFdsChartDrawStyleToIcsDrawStyle((long)drawStyleId, out icsDrawStyle);
        }
    }
}
