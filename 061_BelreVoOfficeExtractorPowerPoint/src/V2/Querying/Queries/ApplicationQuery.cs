/*
 * Models one node of a JSON query tree that Newtonsoft.Json fills in. Scalar members are nullable
 * flags, related objects are nested query nodes, and the "$where" key binds to a filter node.
 * GetChildren walks only the nested nodes, pairing each with its camelCase key, so the flag
 * Version never appears among the children.
 */
using System.Collections.Generic;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries
{
	public class ApplicationQuery : IQueryNode
	{
		
		/// <summary>
		/// Null when the JSON omits the key, which keeps "absent" distinct from an explicit false.
		/// </summary>
		public bool? Version { get; set; }

		
		public ExtractedPresentationRefQuery ActivePresentation { get; set; }

		
		public ExtractedPresentationRefQuery Presentations { get; set; }

		[JsonProperty("$where")]
		public ApplicationWhere Where { get; set; }

		/// <summary>
		/// Any JSON key that matches no property is kept here rather than dropped, so a misspelt
		/// key does not fail deserialization.
		/// </summary>
		[JsonExtensionData]
		public Dictionary<string, JToken> UnknownProperties { get; set; }

		/// <summary>
		/// Yields children lazily in a fixed order, skipping unset ones; a query that sets no
		/// nested node yields nothing.
		/// </summary>
		IEnumerable<(string, IQueryNode)> IQueryNode.GetChildren()
		{
			if (ActivePresentation != null) yield return ("activePresentation", ActivePresentation);
			if (Presentations != null) yield return ("presentations", Presentations);
			if (Where != null) yield return ("$where", Where);
		}
	}
}
