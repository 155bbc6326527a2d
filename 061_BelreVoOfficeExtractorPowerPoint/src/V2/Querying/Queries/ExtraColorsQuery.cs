/*
 * Query node with a single nullable flag, Rgb, and an optional "$where" filter, which is the only
 * child GetChildren can yield.
 */
using System.Collections.Generic;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries
{
	public class ExtraColorsQuery : IQueryNode
	{
		
		public bool? Rgb { get; set; }

		[JsonProperty("$where")]
		public ExtraColorWhere Where { get; set; }

		/// <summary>
		/// Collects JSON keys that bind to no property.
		/// </summary>
		[JsonExtensionData]
		public Dictionary<string, JToken> UnknownProperties { get; set; }

		IEnumerable<(string, IQueryNode)> IQueryNode.GetChildren()
		{
			if (Where != null) yield return ("$where", Where);
		}
	}
}
