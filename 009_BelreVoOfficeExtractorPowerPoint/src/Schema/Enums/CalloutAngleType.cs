/*
 * Lists callout angle settings; implicit numbering makes CalloutAngle30 zero and therefore the
 * default, with Unknown last at six.
 */
namespace BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums
{
    /// <summary>
    /// CalloutFormat.Angle.
    /// </summary>
    public enum CalloutAngleType
    {
        CalloutAngle30,
        CalloutAngle45,
        CalloutAngle60,
        CalloutAngle90,
        CalloutAngleAutomatic,
        CalloutAngleMixed,
        Unknown
    }
}
