/*
 * Translates the three Office callout enumerations (callout type, angle and drop position) into
 * the extractor's own schema enums, one switch expression per enumeration. The functions are
 * stateless and independent, so callers may use them in any order. Listed members map one to one;
 * any other value, including an integer cast outside the listed set, falls through to the Unknown
 * member instead of throwing.
 */
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;
using OfficeCore = Microsoft.Office.Core;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Converters
{
    internal static class CalloutEnumConverter
    {
        /// <summary>
        /// Mixed is kept as its own schema value rather than folded into Unknown, so a mixed
        /// selection stays distinct from an unrecognised value.
        /// </summary>
        internal static CalloutType ConvertCalloutType(OfficeCore.MsoCalloutType calloutType)
        {
            return calloutType switch
            {
                OfficeCore.MsoCalloutType.msoCalloutMixed => CalloutType.Mixed,
                OfficeCore.MsoCalloutType.msoCalloutOne => CalloutType.CalloutOne,
                OfficeCore.MsoCalloutType.msoCalloutTwo => CalloutType.CalloutTwo,
                OfficeCore.MsoCalloutType.msoCalloutThree => CalloutType.CalloutThree,
                OfficeCore.MsoCalloutType.msoCalloutFour => CalloutType.CalloutFour,
                _ => CalloutType.Unknown
            };
        }

        /// <summary>
        /// For example, msoCalloutAngle45 becomes CalloutAngle45, while msoCalloutAngleAutomatic
        /// keeps its own Automatic member and is not resolved to a concrete angle here.
        /// </summary>
        internal static CalloutAngleType ConvertCalloutAngle(OfficeCore.MsoCalloutAngleType msoCalloutAngleType)
        {
            return msoCalloutAngleType switch
            {
                OfficeCore.MsoCalloutAngleType.msoCalloutAngleMixed => CalloutAngleType.CalloutAngleMixed,
                OfficeCore.MsoCalloutAngleType.msoCalloutAngleAutomatic => CalloutAngleType.CalloutAngleAutomatic,
                OfficeCore.MsoCalloutAngleType.msoCalloutAngle30 => CalloutAngleType.CalloutAngle30,
                OfficeCore.MsoCalloutAngleType.msoCalloutAngle45 => CalloutAngleType.CalloutAngle45,
                OfficeCore.MsoCalloutAngleType.msoCalloutAngle60 => CalloutAngleType.CalloutAngle60,
                OfficeCore.MsoCalloutAngleType.msoCalloutAngle90 => CalloutAngleType.CalloutAngle90,
                _ => CalloutAngleType.Unknown
            };
        }

        /// <summary>
        /// Only the drop position category is converted; custom maps to CalloutDropCustom and no
        /// offset value is returned.
        /// </summary>
        internal static CalloutDropType ConvertCalloutDropType(OfficeCore.MsoCalloutDropType calloutFormatDropType)
        {
            return calloutFormatDropType switch
            {
                OfficeCore.MsoCalloutDropType.msoCalloutDropMixed => CalloutDropType.CalloutDropMixed,
                OfficeCore.MsoCalloutDropType.msoCalloutDropCustom => CalloutDropType.CalloutDropCustom,
                OfficeCore.MsoCalloutDropType.msoCalloutDropTop => CalloutDropType.CalloutDropTop,
                OfficeCore.MsoCalloutDropType.msoCalloutDropCenter => CalloutDropType.CalloutDropCenter,
                OfficeCore.MsoCalloutDropType.msoCalloutDropBottom => CalloutDropType.CalloutDropBottom,
                _ => CalloutDropType.Unknown
            };
        }
    }
}
