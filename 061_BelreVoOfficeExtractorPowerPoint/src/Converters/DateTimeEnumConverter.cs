/*
 * Translates PowerPoint interop date-time format values into the extractor's own DateTimeFormat
 * enum, so the extracted model does not depend on the interop types. The single extension method
 * is a switch that returns the extractor member with the matching name. Any value it does not
 * list, including an integer cast to PpDateTimeFormat that matches no member, comes back as
 * DateTimeFormat.Unknown instead of throwing.
 */
namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Converters
{
    using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;
    using Microsoft.Office.Interop.PowerPoint;

    /// <summary>
    /// A converter to convert between the InterOp and extractor date time formats
    /// </summary>
    internal static class DateTimeEnumConverter
    {
        /// <summary>
        /// Converts a interop value for date time format into the extractor format
        /// </summary>
        /// <param name="format">The interop format</param>
        /// <returns>The extractor format</returns>
        internal static DateTimeFormat ConvertDateTimeFormat(this PpDateTimeFormat format)
        {
            // Matching is by enum member, not by underlying number, so the two enums need not
            // share integer values; for example ppDateTimeHmmss yields DateTimeHmmss.
            switch (format)
            {
                // Mixed stays its own result, so a caller can tell a mixed setting from an
                // unmapped one.
                case PpDateTimeFormat.ppDateTimeFormatMixed:
                    return DateTimeFormat.DateTimeFormatMixed;

                case PpDateTimeFormat.ppDateTimeMdyy:
                    return DateTimeFormat.DateTimeMdyy;

                case PpDateTimeFormat.ppDateTimeddddMMMMddyyyy:
                    return DateTimeFormat.DateTimeddddMMMMddyyyy;

                case PpDateTimeFormat.ppDateTimedMMMMyyyy:
                    return DateTimeFormat.DateTimedMMMMyyyy;

                case PpDateTimeFormat.ppDateTimeMMMMdyyyy:
                    return DateTimeFormat.DateTimeMMMMdyyyy;

                case PpDateTimeFormat.ppDateTimedMMMyy:
                    return DateTimeFormat.DateTimedMMMyy;

                case PpDateTimeFormat.ppDateTimeMMMMyy:
                    return DateTimeFormat.DateTimeMMMMyy;

                case PpDateTimeFormat.ppDateTimeMMyy:
                    return DateTimeFormat.DateTimeMMyy;

                case PpDateTimeFormat.ppDateTimeMMddyyHmm:
                    return DateTimeFormat.DateTimeMMddyyHmm;

                case PpDateTimeFormat.ppDateTimeMMddyyhmmAMPM:
                    return DateTimeFormat.DateTimeMMddyyhmmAMPM;

                case PpDateTimeFormat.ppDateTimeHmm:
                    return DateTimeFormat.DateTimeHmm;

                case PpDateTimeFormat.ppDateTimeHmmss:
                    return DateTimeFormat.DateTimeHmmss;

                case PpDateTimeFormat.ppDateTimehmmAMPM:
                    return DateTimeFormat.DateTimehmmAMPM;

                case PpDateTimeFormat.ppDateTimehmmssAMPM:
                    return DateTimeFormat.DateTimehmmssAMPM;

                // FigureOut passes through as its own member and is not resolved to a concrete
                // format here.
                case PpDateTimeFormat.ppDateTimeFigureOut:
                    return DateTimeFormat.DateTimeFigureOut;

                // Falling back to Unknown means any interop member not listed above is returned as
                // Unknown instead of raising an exception.
                default:
                    return DateTimeFormat.Unknown;
            }
        }
    }
}
