/*
 * Lists text frame auto-size modes; members have no explicit values, so default(AutoSize) is
 * AutoSizeMixed, not Unknown.
 */
namespace BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums
{
    /// <summary>
    /// TextFrame.AutoSize.
    /// </summary>
    public enum AutoSize
    {
        AutoSizeMixed,
        AutoSizeNone,
        AutoSizeShapeToFitText,
        AutoSizeTextToFitShape,
        Unknown
    }
}
