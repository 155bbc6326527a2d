using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;
using OfficeCore = Microsoft.Office.Core;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Converters
{
    /// <summary>
    /// Maps the office suite's callout settings to the extractor's schema values one for one.
    /// </summary>
    internal static class CalloutEnumConverter
    {
        internal static CalloutType ConvertCalloutType(OfficeCore.MsoCalloutType calloutType)
        {
            // Values not listed here, including any added later, map to Undefined instead of
            // throwing. The suite's Mixed value maps to the schema's Mixed.
            return calloutType switch
            {
                OfficeCore.MsoCalloutType.msoCalloutMixed => CalloutType.Mixed,
                OfficeCore.MsoCalloutType.msoCalloutOne => CalloutType.One,
                OfficeCore.MsoCalloutType.msoCalloutTwo => CalloutType.Two,
                OfficeCore.MsoCalloutType.msoCalloutThree => CalloutType.Three,
                OfficeCore.MsoCalloutType.msoCalloutFour => CalloutType.Four,
                _ => CalloutType.Undefined
            };
        }

        /// <summary>
        /// Unlisted angle values fall back to Undefined, and Automatic is kept distinct from the
        /// fixed angles.
        /// </summary>
        internal static CalloutAngleType ConvertCalloutAngle(OfficeCore.MsoCalloutAngleType msoCalloutAngleType)
        {
            return msoCalloutAngleType switch
            {
                OfficeCore.MsoCalloutAngleType.msoCalloutAngleMixed => CalloutAngleType.Mixed,
                OfficeCore.MsoCalloutAngleType.msoCalloutAngleAutomatic => CalloutAngleType.Automatic,
                OfficeCore.MsoCalloutAngleType.msoCalloutAngle30 => CalloutAngleType.Angle30,
                OfficeCore.MsoCalloutAngleType.msoCalloutAngle45 => CalloutAngleType.Angle45,
                OfficeCore.MsoCalloutAngleType.msoCalloutAngle60 => CalloutAngleType.Angle60,
                OfficeCore.MsoCalloutAngleType.msoCalloutAngle90 => CalloutAngleType.Angle90,
                _ => CalloutAngleType.Undefined
            };
        }

        /// <summary>
        /// Unlisted drop values map to Undefined. Custom is kept as its own value rather than being
        /// folded into a fixed position.
        /// </summary>
        internal static CalloutDropType ConvertCalloutDropType(OfficeCore.MsoCalloutDropType calloutFormatDropType)
        {
            return calloutFormatDropType switch
            {
                OfficeCore.MsoCalloutDropType.msoCalloutDropMixed => CalloutDropType.Mixed,
                OfficeCore.MsoCalloutDropType.msoCalloutDropCustom => CalloutDropType.Custom,
                OfficeCore.MsoCalloutDropType.msoCalloutDropTop => CalloutDropType.Top,
                OfficeCore.MsoCalloutDropType.msoCalloutDropCenter => CalloutDropType.Center,
                OfficeCore.MsoCalloutDropType.msoCalloutDropBottom => CalloutDropType.Bottom,
                _ => CalloutDropType.Undefined
            };
        }
    }
}
