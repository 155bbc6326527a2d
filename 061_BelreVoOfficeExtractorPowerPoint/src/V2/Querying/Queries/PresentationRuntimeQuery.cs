using System.Collections.Generic;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries;

/// <summary>
/// Query controlling which runtime presentation fields are returned.
/// </summary>
public class PresentationRuntimeQuery : IQueryNode
{
    /// <summary>
    /// Gets or sets a value indicating whether the open presentation id should be returned.
    /// </summary>
    public bool? OpenPresentationId { get; set; }

    /// <summary>
    /// Gets or sets a value indicating whether the name should be returned.
    /// </summary>
    public bool? Name { get; set; }

    /// <summary>
    /// Gets or sets a value indicating whether saved status should be returned.
    /// </summary>
    public bool? Saved { get; set; }

    /// <summary>
    /// Gets or sets a value indicating whether read only status should be returned.
    /// </summary>
    public bool? ReadOnly { get; set; }

    /// <summary>
    /// Gets or sets the runtime application query.
    /// </summary>
    public ApplicationQuery? Application { get; set; }

    /// <summary>
    /// Gets or sets the runtime slide show window query.
    /// </summary>
    public SlideShowWindowQuery? SlideShowWindow { get; set; }

    /// <summary>
    /// Gets or sets the runtime windows query.
    /// </summary>
    public WindowsQuery? Windows { get; set; }

    /// <summary>
    /// Optional filter applied before returning runtime properties.
    /// </summary>
    [JsonProperty("$where")]
    public PresentationRuntimeWhere? Where { get; set; }

    /// <summary>
    /// Captures unsupported JSON properties for validation.
    /// </summary>
    [JsonExtensionData]
    public Dictionary<string, JToken>? UnknownProperties { get; set; }

    /// <summary>
    /// Windows, application and slide show window are the only nested nodes; the boolean flags are
    /// not children.
    /// </summary>
    IEnumerable<(string, IQueryNode)> IQueryNode.GetChildren()
    {
        if (Application != null)
        {
            yield return ("application", Application);
        }

        if (SlideShowWindow != null)
        {
            yield return ("slideShowWindow", SlideShowWindow);
        }

        if (Windows != null)
        {
            yield return ("windows", Windows);
        }

        if (Where != null)
        {
            yield return ("$where", Where);
        }
    }
}
