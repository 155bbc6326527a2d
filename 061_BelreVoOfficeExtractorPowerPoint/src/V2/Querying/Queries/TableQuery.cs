/*
 * Query node for a table. Nullable flags cover the banding and header options, while nested
 * queries reach the background, style, rows, columns and the owning shape. GetChildren yields
 * those nested nodes that are set, in declaration order, ending with "$where". Rows and Columns
 * lead to cells, and cells lead back to shapes and tables, so the tree's depth is bounded only by
 * the JSON.
 */
using System.Collections.Generic;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries
{
	public class TableQuery : IQueryNode
	{
		
		/// <summary>
		/// The seven flags through Title stay null unless named in the JSON. They are not children.
		/// </summary>
		public bool? FirstCol { get; set; }

		
		public bool? FirstRow { get; set; }

		
		public bool? HorizBanding { get; set; }

		
		public bool? LastCol { get; set; }

		
		public bool? LastRow { get; set; }

		
		public bool? VertBanding { get; set; }

		
		public bool? Title { get; set; }

		
		/// <summary>
		/// The first nested node. Background, Style, Rows, Columns and ParentShape are yielded in
		/// this order.
		/// </summary>
		public TableBackgroundQuery Background { get; set; }

		
		public TableStyleQuery Style { get; set; }

		
		public TableRowsQuery Rows { get; set; }

		
		public TableColumnsQuery Columns { get; set; }

		
		/// <summary>
		/// ShapesQuery, whose Table member is this type, so shape and table queries can alternate.
		/// </summary>
		public ShapesQuery ParentShape { get; set; }

		[JsonProperty("$where")]
		public TableWhere Where { get; set; }

		/// <summary>
		/// Collects JSON keys that bind to no property.
		/// </summary>
		[JsonExtensionData]
		public Dictionary<string, JToken> UnknownProperties { get; set; }

		IEnumerable<(string, IQueryNode)> IQueryNode.GetChildren()
		{
			if (Background != null) yield return ("background", Background);
			if (Style != null) yield return ("style", Style);
			if (Rows != null) yield return ("rows", Rows);
			if (Columns != null) yield return ("columns", Columns);
			if (ParentShape != null) yield return ("parentShape", ParentShape);
			if (Where != null) yield return ("$where", Where);
		}
	}
}
