/*
 * Names the line styles; Single comes first, so it is 0 and the enum's default.
 */
namespace BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums
{
    /// <summary>
    /// LineFormat.Style.
    /// </summary>
    public enum LineStyleType
    {
        Single,
        Mixed,
        ThickBetweenThin,
        ThinThick,
        ThickThin,
        ThinThin,
        Unknown
    }
}
