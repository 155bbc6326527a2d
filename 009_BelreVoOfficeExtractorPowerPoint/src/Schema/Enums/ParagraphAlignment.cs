/*
 * Names the paragraph alignments, numbered from 0 in the order written.
 */
namespace BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums
{
    /// <summary>
    /// ParagraphFormat.Alignment.
    /// </summary>
    public enum ParagraphAlignment
    {
        Mixed,
        Left,
        Centered,
        Right,
        Justify,
        Distribute,
        ThaiDistubute,
        JustifyLow,
        /// <summary>
        /// None, not Unknown, comes last here, numbered 8.
        /// </summary>
        None
    }
}
