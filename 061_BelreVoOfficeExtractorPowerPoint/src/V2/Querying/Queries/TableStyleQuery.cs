/*
 * Query node for a table style, with two nullable flags and an optional "$where" filter. That
 * filter is the only child GetChildren can yield.
 */
using System.Collections.Generic;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries
{
	public class TableStyleQuery : IQueryNode
	{
		
		/// <summary>
		/// Null when absent from the JSON. Flags are never yielded as children.
		/// </summary>
		public bool? Id { get; set; }

		
		public bool? Name { get; set; }

		[JsonProperty("$where")]
		public TableStyleWhere Where { get; set; }

		/// <summary>
		/// Collects JSON keys that match no property.
		/// </summary>
		[JsonExtensionData]
		public Dictionary<string, JToken> UnknownProperties { get; set; }

		IEnumerable<(string, IQueryNode)> IQueryNode.GetChildren()
		{
			if (Where != null) yield return ("$where", Where);
		}
	}
}
