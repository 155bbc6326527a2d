using System.Collections.Generic;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries;

/// <summary>
/// Query controlling which paragraph properties are returned.
/// </summary>
public class ParagraphsQuery : IQueryNode
{
    /// <summary>
    /// Gets or sets a value indicating whether the text should be returned.
    /// </summary>
    public bool? Text { get; set; }

    /// <summary>
    /// Gets or sets a value indicating whether the start offset should be returned.
    /// </summary>
    public bool? Start { get; set; }

    /// <summary>
    /// Gets or sets a value indicating whether the length should be returned.
    /// </summary>
    public bool? Length { get; set; }

    /// <summary>
    /// Gets or sets a value indicating whether the left bound should be returned.
    /// </summary>
    public bool? BoundLeft { get; set; }

    /// <summary>
    /// Gets or sets a value indicating whether the top bound should be returned.
    /// </summary>
    public bool? BoundTop { get; set; }

    /// <summary>
    /// Gets or sets a value indicating whether the bounding height should be returned.
    /// </summary>
    public bool? BoundHeight { get; set; }

    /// <summary>
    /// Gets or sets a value indicating whether the bounding width should be returned.
    /// </summary>
    public bool? BoundWidth { get; set; }

    /// <summary>
    /// Gets or sets the paragraph format query.
    /// </summary>
    public ParagraphFormatQuery? ParagraphFormat { get; set; }

    /// <summary>
    /// Gets or sets the default run format query.
    /// </summary>
    public RunFormatQuery? DefaultRunFormat { get; set; }

    /// <summary>
    /// Gets or sets the runs query.
    /// </summary>
    public RunsQuery? Runs { get; set; }

    /// <summary>
    /// Gets or sets the parent text frame query.
    /// </summary>
    public TextFrameQuery? ParentTextFrame { get; set; }

    /// <summary>
    /// Gets or sets a value indicating whether paragraph index should be returned.
    /// </summary>
    public bool? Index { get; set; }

    /// <summary>
    /// Optional filter applied before returning paragraphs.
    /// </summary>
    [JsonProperty("$where")]
    public ParagraphWhere? Where { get; set; }

    /// <summary>
    /// Captures unsupported JSON properties for validation.
    /// </summary>
    [JsonExtensionData]
    public Dictionary<string, JToken>? UnknownProperties { get; set; }

    /// <summary>
    /// Walk order is paragraph format, default run format, runs, parent text frame, then the
    /// filter.
    /// </summary>
    IEnumerable<(string, IQueryNode)> IQueryNode.GetChildren()
    {
        if (ParagraphFormat != null)
        {
            yield return ("paragraphFormat", ParagraphFormat);
        }

        if (DefaultRunFormat != null)
        {
            yield return ("defaultRunFormat", DefaultRunFormat);
        }

        if (Runs != null)
        {
            yield return ("runs", Runs);
        }

        // ParentTextFrame refers back to the containing text frame, so queries may nest upward as
        // well as down.
        if (ParentTextFrame != null)
        {
            yield return ("parentTextFrame", ParentTextFrame);
        }

        if (Where != null)
        {
            yield return ("$where", Where);
        }
    }
}
