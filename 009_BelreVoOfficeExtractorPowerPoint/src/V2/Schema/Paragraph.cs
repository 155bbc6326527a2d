/*
 * A paragraph: text, start, length, index, bounds, paragraph format, runs and a default run
 * format.
 */
using System.Collections.Generic;

namespace BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;

public class Paragraph
{
    public int? Length { get; set; }

    public ParagraphFormat ParagraphFormat { get; set; }

    public string Text { get; set; }

    public int? Start { get; set; }

    public int? Index { get; set; }

    public float? BoundLeft { get; set; }

    public float? BoundTop { get; set; }

    public float? BoundHeight { get; set; }

    public float? BoundWidth { get; set; }

    public IList<Run> Runs { get; set; }

    public RunFormat DefaultRunFormat { get; set; }

    /// <summary>
    /// Upward link to a TextFrame; Run carries the same link plus ParentParagraph.
    /// </summary>
    public TextFrame ParentTextFrame { get; set; }
}
