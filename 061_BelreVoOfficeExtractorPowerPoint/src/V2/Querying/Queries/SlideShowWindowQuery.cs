/*
 * Query node for a slide show window. It holds nullable flags for state and geometry, a nested
 * view query, and an optional "$where" filter. GetChildren yields the view before the filter, each
 * only when set.
 */
using System.Collections.Generic;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries
{
	public class SlideShowWindowQuery : IQueryNode
	{
		
		public bool? Active { get; set; }

		
		public bool? IsFullScreen { get; set; }

		
		public bool? Width { get; set; }

		
		public bool? Height { get; set; }

		
		public bool? Top { get; set; }

		
		public bool? Left { get; set; }

		
		/// <summary>
		/// The one nested node apart from "$where". It is absent from the children when null.
		/// </summary>
		public SlideShowViewQuery View { get; set; }

		[JsonProperty("$where")]
		public SlideShowWindowWhere Where { get; set; }

		/// <summary>
		/// Stores JSON keys with no matching property.
		/// </summary>
		[JsonExtensionData]
		public Dictionary<string, JToken> UnknownProperties { get; set; }

		IEnumerable<(string, IQueryNode)> IQueryNode.GetChildren()
		{
			if (View != null) yield return ("view", View);
			if (Where != null) yield return ("$where", Where);
		}
	}
}
