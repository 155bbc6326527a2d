/*
 * Paragraph text directions; Mixed is 0 and the default, None is 3.
 */
namespace BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums
{
    /// <summary>
    /// ParagraphFormat.TextDirection.
    /// </summary>
    public enum TextDirection
    {
        Mixed,
        LeftToRight,
        RightToLeft,
        None
    }
}
