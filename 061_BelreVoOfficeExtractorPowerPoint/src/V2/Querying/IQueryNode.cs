using Newtonsoft.Json.Linq;
using System.Collections.Generic;
namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying;
/// <summary>
/// Interface for all Query Nodes
/// </summary>
public interface IQueryNode {
    /// <summary>
    /// Gets the unknown properties.
    /// </summary>
    /// <value>
    /// The unknown properties.
    /// </value>
    Dictionary<string, JToken> UnknownProperties { get; }
    /// <summary>
    /// Gets the children.
    /// </summary>
    IEnumerable<(string, IQueryNode)> GetChildren();
}
