/*
 * A text run with text, position, bounds and format.
 */
namespace BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;

public class Run
{
    public string Text { get; set; }

    public int? Start { get; set; }

    public int? Length { get; set; }

    public int? Index { get; set; }

    public float? BoundLeft { get; set; }

    public float? BoundTop { get; set; }

    public float? BoundHeight { get; set; }

    public float? BoundWidth { get; set; }

    public Paragraph ParentParagraph { get; set; }

    /// <summary>
    /// Kept beside ParentParagraph even though Paragraph has its own ParentTextFrame; the two links
    /// can be set independently.
    /// </summary>
    public TextFrame ParentTextFrame { get; set; }

    public RunFormat RunFormat { get; set; }
}
