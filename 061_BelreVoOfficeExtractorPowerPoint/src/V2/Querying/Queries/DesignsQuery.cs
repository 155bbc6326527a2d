using System.Collections.Generic;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries;

/// <summary>
/// Query controlling how designs are returned from the active presentation.
/// </summary>
public class DesignsQuery : IQueryNode
{
    /// <summary>
    /// Gets or sets a value indicating whether the name should be returned.
    /// </summary>
    public bool? Name { get; set; }

    /// <summary>
    /// Gets or sets details for the slide master associated with the design.
    /// </summary>
    public MasterQuery? SlideMaster { get; set; }

    /// <summary>
    /// Optional filter applied before returning designs.
    /// </summary>
    [JsonProperty("$where")]
    public DesignWhere? Where { get; set; }

    /// <summary>
    /// Captures unsupported JSON properties for validation.
    /// </summary>
    [JsonExtensionData]
    public Dictionary<string, JToken>? UnknownProperties { get; set; }

    /// <summary>
    /// Only nested query nodes are yielded; plain flags such as Name are not children, and null
    /// branches are skipped.
    /// </summary>
    IEnumerable<(string, IQueryNode)> IQueryNode.GetChildren()
    {
        if (SlideMaster != null)
        {
            // These keys are camelCase to match the JSON property names of the query.
            yield return ("slideMaster", SlideMaster);
        }

        if (Where != null)
        {
            yield return ("$where", Where);
        }
    }
}
