/*
 * Query node for a table cell. It nests a shape query for the cell contents, a borders query, and
 * parent row and column queries, alongside two nullable index flags and an optional "$where"
 * filter. GetChildren yields the nested nodes that are set, in declaration order, with "$where"
 * last.
 */
using System.Collections.Generic;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries
{
	public class TableCellsQuery : IQueryNode
	{
		
		/// <summary>
		/// A full ShapesQuery, so a cell can ask for text, fill and even a nested table, just as a
		/// top-level shape can.
		/// </summary>
		public ShapesQuery Shape { get; set; }

		
		public CellBordersQuery Borders { get; set; }

		
		/// <summary>
		/// Parent row and column queries can in turn reach back to cells, so depth follows the
		/// JSON.
		/// </summary>
		public TableRowsQuery ParentRow { get; set; }

		
		public TableColumnsQuery ParentColumn { get; set; }

		
		/// <summary>
		/// Flags only; these are never yielded as children.
		/// </summary>
		public bool? RowIndex { get; set; }

		
		public bool? ColumnIndex { get; set; }

		[JsonProperty("$where")]
		public TableCellWhere Where { get; set; }

		/// <summary>
		/// Stores JSON keys with no matching property.
		/// </summary>
		[JsonExtensionData]
		public Dictionary<string, JToken> UnknownProperties { get; set; }

		IEnumerable<(string, IQueryNode)> IQueryNode.GetChildren()
		{
			if (Shape != null) yield return ("shape", Shape);
			if (Borders != null) yield return ("borders", Borders);
			if (ParentRow != null) yield return ("parentRow", ParentRow);
			if (ParentColumn != null) yield return ("parentColumn", ParentColumn);
			if (Where != null) yield return ("$where", Where);
		}
	}
}
