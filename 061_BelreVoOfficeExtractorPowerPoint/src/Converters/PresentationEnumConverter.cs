/*
 * Converts three PowerPoint interop slide-show settings (advance mode, show type and range type)
 * into the extractor's schema enums. Each method is a stateless switch that matches the interop
 * member and returns the schema member of the same name. Every unmatched value goes to that schema
 * enum's None member instead of throwing, so callers get a defined result for any input.
 */
namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Converters
{
    using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;
    using Microsoft.Office.Interop.PowerPoint;

    /// <summary>
    /// Enumeration converter for Slide related Enums.
    /// </summary>
    public static class PresentationEnumConverter
    {
        /// <summary>
        /// Gets the <see cref="SlideShowAdvanceMode" />. <see cref="PpSlideShowAdvanceMode" />.
        /// </summary>
        /// <param name="value">The value.</param>
        /// <returns>Converted Enum.</returns>
        public static SlideShowAdvanceMode ConvertSlideShowAdvanceMode(PpSlideShowAdvanceMode value)
        {
            SlideShowAdvanceMode result;
            // Cases compare enum members, not numbers, so the two enums may number their members
            // differently. A value outside the three listed, including an integer cast that names
            // no member, falls through to the default.
            switch (value)
            {
                case PpSlideShowAdvanceMode.ppSlideShowManualAdvance:
                    result = SlideShowAdvanceMode.ppSlideShowManualAdvance;
                    break;

                case PpSlideShowAdvanceMode.ppSlideShowUseSlideTimings:
                    result = SlideShowAdvanceMode.ppSlideShowUseSlideTimings;
                    break;

                case PpSlideShowAdvanceMode.ppSlideShowRehearseNewTimings:
                    result = SlideShowAdvanceMode.ppSlideShowRehearseNewTimings;
                    break;

                default:
                    // ppSlideShowAdvNone marks an unmatched advance mode, and the caller receives
                    // it instead of an exception.
                    result = SlideShowAdvanceMode.ppSlideShowAdvNone;
                    break;
            }

            return result;
        }

        /// <summary>
        /// Gets the <see cref="SlideShowType" />. <see cref="PpSlideShowType" />.
        /// </summary>
        /// <param name="value">The value.</param>
        /// <returns>Converted Enum.</returns>
        public static SlideShowType ConvertSlideShowType(PpSlideShowType value)
        {
            SlideShowType result;
            // This follows the same pattern as the advance-mode switch: speaker, window and kiosk
            // pass through by name, and anything else becomes ppShowTypeNone.
            switch (value)
            {
                case PpSlideShowType.ppShowTypeSpeaker:
                    result = SlideShowType.ppShowTypeSpeaker;
                    break;

                case PpSlideShowType.ppShowTypeWindow:
                    result = SlideShowType.ppShowTypeWindow;
                    break;

                case PpSlideShowType.ppShowTypeKiosk:
                    result = SlideShowType.ppShowTypeKiosk;
                    break;

                default:
                    result = SlideShowType.ppShowTypeNone;
                    break;
            }

            return result;
        }

        /// <summary>
        /// Gets the <see cref="SlideShowRangeType" /> from the <see cref="PpSlideShowRangeType" />.
        /// </summary>
        /// <param name="value">The value.</param>
        /// <returns>Converted Enum.</returns>
        public static SlideShowRangeType ConvertSlideShowRangeType(PpSlideShowRangeType value)
        {
            SlideShowRangeType result;
            switch (value)
            {
                case PpSlideShowRangeType.ppShowAll:
                    result = SlideShowRangeType.ppShowAll;
                    break;

                case PpSlideShowRangeType.ppShowNamedSlideShow:
                    result = SlideShowRangeType.ppShowNamedSlideShow;
                    break;

                // Only the kind of range is returned here, because this method takes no start or
                // end slide.
                case PpSlideShowRangeType.ppShowSlideRange:
                    result = SlideShowRangeType.ppShowSlideRange;
                    break;

                default:
                    // Unmatched range types map to ppShowRangeTypeNone, so all three converters
                    // handle unknown input the same way.
                    result = SlideShowRangeType.ppShowRangeTypeNone;
                    break;
            }

            return result;
        }
    }
}
