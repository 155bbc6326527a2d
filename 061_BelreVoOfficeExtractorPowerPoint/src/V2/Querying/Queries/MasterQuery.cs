using System.Collections.Generic;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries;

/// <summary>
/// Query controlling which master details are returned for a section.
/// </summary>
public class MasterQuery : IQueryNode
{
    /// <summary>
    /// Gets or sets a value indicating whether the name should be returned.
    /// </summary>
    public bool? Name { get; set; }

    /// <summary>
    /// Gets or sets the text styles to include.
    /// </summary>
    public TextStylesQuery? TextStyles { get; set; }

    /// <summary>
    /// Gets or sets the font scheme to include.
    /// </summary>
    public FontSchemeQuery? FontScheme { get; set; }

    /// <summary>
    /// Gets or sets the color scheme to include.
    /// </summary>
    public ColorSchemeQuery? ColorScheme { get; set; }

    /// <summary>
    /// Gets or sets the collection of shape queries.
    /// </summary>
    public ShapesQuery? Shapes { get; set; }

    /// <summary>
    /// Gets or sets the collection of custom layout queries.
    /// </summary>
    public CustomLayoutsQuery? CustomLayouts { get; set; }

    /// <summary>
    /// Optional filter applied before returning master records.
    /// </summary>
    [JsonProperty("$where")]
    public MasterWhere? Where { get; set; }

    /// <summary>
    /// Captures unsupported JSON properties for validation.
    /// </summary>
    [JsonExtensionData]
    public Dictionary<string, JToken>? UnknownProperties { get; set; }

    /// <summary>
    /// Children come out in the order declared here, with $where always last; unset branches are
    /// skipped entirely.
    /// </summary>
    IEnumerable<(string, IQueryNode)> IQueryNode.GetChildren()
    {
        if (TextStyles != null)
        {
            yield return ("textStyles", TextStyles);
        }

        if (FontScheme != null)
        {
            yield return ("fontScheme", FontScheme);
        }

        if (ColorScheme != null)
        {
            yield return ("colorScheme", ColorScheme);
        }

        if (Shapes != null)
        {
            yield return ("shapes", Shapes);
        }

        if (CustomLayouts != null)
        {
            yield return ("customLayouts", CustomLayouts);
        }

        if (Where != null)
        {
            yield return ("$where", Where);
        }
    }
}
