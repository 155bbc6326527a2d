/*
 * Query node for a document view. It holds three nullable flags, a nested active-slide query, and
 * an optional "$where" filter. GetChildren yields the active slide before the filter, each only
 * when set.
 */
using System.Collections.Generic;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries
{
	public class ViewQuery : IQueryNode
	{
		
		public bool? Type { get; set; }

		
		public bool? ActiveSlideId { get; set; }

		
		public bool? Zoom { get; set; }

		
		/// <summary>
		/// A full SlidesQuery, so everything a slide query can nest is reachable from here.
		/// </summary>
		public SlidesQuery ActiveSlide { get; set; }

		[JsonProperty("$where")]
		public ViewWhere Where { get; set; }

		/// <summary>
		/// Unmatched JSON keys end up here.
		/// </summary>
		[JsonExtensionData]
		public Dictionary<string, JToken> UnknownProperties { get; set; }

		IEnumerable<(string, IQueryNode)> IQueryNode.GetChildren()
		{
			if (ActiveSlide != null) yield return ("activeSlide", ActiveSlide);
			if (Where != null) yield return ("$where", Where);
		}
	}
}
