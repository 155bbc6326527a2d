/*
 * Lists color format kinds with explicit values; Unknown is zero, so an unassigned value reads as
 * Unknown.
 */
namespace BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums
{
    /// <summary>
    /// ColorFormat.ObjectThemeColor.
    /// </summary>
    public enum ColorFormatType
    {
        RGB = 1,     // MsoColorType.msoColorTypeRGB (1)
        Scheme = 2,  // MsoColorType.msoColorTypeScheme (2)
        Unknown = 0
    }
}
