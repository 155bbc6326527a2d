/*
 * Query node for a presentation reference, made of two nullable flags and an optional "$where"
 * filter. Because it holds no nested nodes, "$where" is the only child GetChildren can yield.
 */
using System.Collections.Generic;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries
{
	public class ExtractedPresentationRefQuery : IQueryNode
	{
		
		/// <summary>
		/// Each flag stays null unless its key appears in the JSON.
		/// </summary>
		public bool? FullName { get; set; }

		public bool? OpenPresentationId { get; set; }

		[JsonProperty("$where")]
		public ExtractedPresentationRefWhere Where { get; set; }

		[JsonExtensionData]
		public Dictionary<string, JToken> UnknownProperties { get; set; }

		IEnumerable<(string, IQueryNode)> IQueryNode.GetChildren()
		{
			if (Where != null) yield return ("$where", Where);
		}
	}
}
