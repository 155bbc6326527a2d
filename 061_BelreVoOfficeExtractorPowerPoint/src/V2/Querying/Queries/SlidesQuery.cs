/*
 * Query node for a slide. Nullable flags cover scalar values, and nested queries reach the design,
 * layout, background, headers and footers, notes page, tags and shapes. GetChildren yields each
 * nested node that is set, in declaration order, with "$where" last. The flags are skipped,
 * including Index, which is declared after Shapes.
 */
using System.Collections.Generic;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries
{
	public class SlidesQuery : IQueryNode
	{
		
		public bool? SlideId { get; set; }

		
		public bool? Name { get; set; }

		
		public bool? SlideNumber { get; set; }

		
		public bool? Layout { get; set; }

		
		public DesignsQuery Design { get; set; }

		
		public CustomLayoutsQuery CustomLayout { get; set; }

		
		public bool? Hidden { get; set; }

		
		public bool? DisplayMasterShapes { get; set; }

		
		public bool? FollowMasterBackground { get; set; }

		
		/// <summary>
		/// Typed as a fill-format query but yielded under the key "background".
		/// </summary>
		public FillFormatQuery Background { get; set; }

		
		public HeadersFootersQuery HeadersFooters { get; set; }

		
		public NotesPageQuery NotesPage { get; set; }

		
		public TagsQuery Tags { get; set; }

		
		/// <summary>
		/// Leads into ShapesQuery, which has its own ParentSlide back to this type, so nesting can
		/// cycle through the JSON levels.
		/// </summary>
		public ShapesQuery Shapes { get; set; }

		
		/// <summary>
		/// A flag rather than a node, so GetChildren does not yield it despite its position.
		/// </summary>
		public bool? Index { get; set; }

		[JsonProperty("$where")]
		public SlideWhere Where { get; set; }

		/// <summary>
		/// Collects JSON keys that bind to no property.
		/// </summary>
		[JsonExtensionData]
		public Dictionary<string, JToken> UnknownProperties { get; set; }

		IEnumerable<(string, IQueryNode)> IQueryNode.GetChildren()
		{
			if (Design != null) yield return ("design", Design);
			if (CustomLayout != null) yield return ("customLayout", CustomLayout);
			if (Background != null) yield return ("background", Background);
			if (HeadersFooters != null) yield return ("headersFooters", HeadersFooters);
			if (NotesPage != null) yield return ("notesPage", NotesPage);
			if (Tags != null) yield return ("tags", Tags);
			if (Shapes != null) yield return ("shapes", Shapes);
			if (Where != null) yield return ("$where", Where);
		}
	}
}
