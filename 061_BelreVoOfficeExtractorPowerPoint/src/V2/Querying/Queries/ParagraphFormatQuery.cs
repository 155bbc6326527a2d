using System.Collections.Generic;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries;

/// <summary>
/// Query controlling which paragraph format properties are returned.
/// </summary>
public class ParagraphFormatQuery : IQueryNode
{
    /// <summary>
    /// Gets or sets a value indicating whether alignment should be returned.
    /// </summary>
    public bool? Alignment { get; set; }

    /// <summary>
    /// Gets or sets a value indicating whether space before should be returned.
    /// </summary>
    public bool? SpaceBefore { get; set; }

    /// <summary>
    /// Gets or sets a value indicating whether space after should be returned.
    /// </summary>
    public bool? SpaceAfter { get; set; }

    /// <summary>
    /// Gets or sets a value indicating whether space within should be returned.
    /// </summary>
    public bool? SpaceWithin { get; set; }

    /// <summary>
    /// Gets or sets a value indicating whether indent level should be returned.
    /// </summary>
    public bool? IndentLevel { get; set; }

    /// <summary>
    /// Gets or sets a value indicating whether the first line indent should be returned.
    /// </summary>
    public bool? FirstLineIndent { get; set; }

    /// <summary>
    /// Gets or sets a value indicating whether the left indent should be returned.
    /// </summary>
    public bool? LeftIndent { get; set; }

    /// <summary>
    /// Gets or sets a value indicating whether the right indent should be returned.
    /// </summary>
    public bool? RightIndent { get; set; }

    /// <summary>
    /// Gets or sets a value indicating whether word wrap should be returned.
    /// </summary>
    public bool? WordWrap { get; set; }

    /// <summary>
    /// Gets or sets a value indicating whether hanging punctuation should be returned.
    /// </summary>
    public bool? HangingPunctuation { get; set; }

    /// <summary>
    /// Gets or sets a value indicating whether far east line break control should be returned.
    /// </summary>
    public bool? FarEastLineBreakControl { get; set; }

    /// <summary>
    /// Gets or sets a value indicating whether the line rule before should be returned.
    /// </summary>
    public bool? LineRuleBefore { get; set; }

    /// <summary>
    /// Gets or sets a value indicating whether the line rule after should be returned.
    /// </summary>
    public bool? LineRuleAfter { get; set; }

    /// <summary>
    /// Gets or sets a value indicating whether the line rule within should be returned.
    /// </summary>
    public bool? LineRuleWithin { get; set; }

    /// <summary>
    /// Gets or sets a value indicating whether text direction should be returned.
    /// </summary>
    public bool? TextDirection { get; set; }

    /// <summary>
    /// Gets or sets a value indicating whether base line alignment should be returned.
    /// </summary>
    public bool? BaseLineAlignment { get; set; }

    /// <summary>
    /// Gets or sets the bullet format query.
    /// </summary>
    public BulletFormatQuery? BulletFormat { get; set; }

    /// <summary>
    /// Optional filter applied before returning paragraph format records.
    /// </summary>
    [JsonProperty("$where")]
    public ParagraphFormatWhere? Where { get; set; }

    /// <summary>
    /// Captures unsupported JSON properties for validation.
    /// </summary>
    [JsonExtensionData]
    public Dictionary<string, JToken>? UnknownProperties { get; set; }

    /// <summary>
    /// Of all the format flags, BulletFormat is the only nested child apart from the filter.
    /// </summary>
    IEnumerable<(string, IQueryNode)> IQueryNode.GetChildren()
    {
        if (BulletFormat != null)
        {
            yield return ("bulletFormat", BulletFormat);
        }

        if (Where != null)
        {
            yield return ("$where", Where);
        }
    }
}
