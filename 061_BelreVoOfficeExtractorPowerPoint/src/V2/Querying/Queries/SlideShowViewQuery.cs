/*
 * Query node for a slide show view. It holds six nullable flags and an optional "$where" filter,
 * and that filter is the only child GetChildren can yield.
 */
using System.Collections.Generic;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries
{
	public class SlideShowViewQuery : IQueryNode
	{
		
		/// <summary>
		/// Null when the key is missing from the JSON, so an omitted key is distinguishable from
		/// false.
		/// </summary>
		public bool? State { get; set; }

		
		public bool? CurrentShowPosition { get; set; }

		
		public bool? ActiveSlideId { get; set; }

		
		public bool? Zoom { get; set; }

		
		public bool? SlideShowName { get; set; }

		
		public bool? MediaControlsVisible { get; set; }

		[JsonProperty("$where")]
		public SlideShowViewWhere Where { get; set; }

		/// <summary>
		/// Unmatched JSON keys end up here.
		/// </summary>
		[JsonExtensionData]
		public Dictionary<string, JToken> UnknownProperties { get; set; }

		IEnumerable<(string, IQueryNode)> IQueryNode.GetChildren()
		{
			if (Where != null) yield return ("$where", Where);
		}
	}
}
