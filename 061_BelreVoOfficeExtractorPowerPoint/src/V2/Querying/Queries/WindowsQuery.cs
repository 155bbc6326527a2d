/*
 * Query node for a window. It holds nullable flags for state, caption and geometry, a nested view
 * query, and an optional "$where" filter. GetChildren yields the view then the filter, skipping
 * whichever is null.
 */
using System.Collections.Generic;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries
{
	public class WindowsQuery : IQueryNode
	{
		
		public bool? Active { get; set; }

		
		public bool? Caption { get; set; }

		
		public bool? WindowState { get; set; }

		
		public bool? Width { get; set; }

		
		public bool? Height { get; set; }

		
		public bool? Top { get; set; }

		
		public bool? Left { get; set; }

		
		/// <summary>
		/// Leads to ViewQuery and from there to the active slide, its shapes and beyond.
		/// </summary>
		public ViewQuery View { get; set; }

		[JsonProperty("$where")]
		public WindowWhere Where { get; set; }

		/// <summary>
		/// Collects JSON keys that bind to no property.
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
