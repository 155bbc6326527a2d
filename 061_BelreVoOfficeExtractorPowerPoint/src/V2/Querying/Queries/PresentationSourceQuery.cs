using System.Collections.Generic;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries;

/// <summary>
/// Selects the fields that locate the presentation file; FullName and Path are flags that are true
/// when requested.
/// </summary>
public class PresentationSourceQuery : IQueryNode
{
    public bool? FullName { get; set; }

    public bool? Path { get; set; }

    /// <summary>
    /// Optional filter applied before returning source properties.
    /// </summary>
    [JsonProperty("$where")]
    public PresentationSourceWhere? Where { get; set; }

    /// <summary>
    /// Captures unsupported JSON properties for later validation.
    /// </summary>
    [JsonExtensionData]
    public Dictionary<string, JToken>? UnknownProperties { get; set; }

    /// <summary>
    /// This node has no data children, so the filter is all it ever yields.
    /// </summary>
    IEnumerable<(string, IQueryNode)> IQueryNode.GetChildren()
    {
        if (Where != null)
        {
            yield return ("$where", Where);
        }
    }
}
