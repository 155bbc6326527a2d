/*
 * Query node for a table column. It holds flags for width, cell count and index, a nested cells
 * query, a parent-table query, and an optional "$where" filter. It mirrors TableRowsQuery, with
 * Width in place of Height.
 */
using System.Collections.Generic;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries
{
	public class TableColumnsQuery : IQueryNode
	{
		
		public bool? Width { get; set; }

		
		/// <summary>
		/// Yielded as "cells". Its own ParentColumn can lead back to this type.
		/// </summary>
		public TableCellsQuery Cells { get; set; }

		
		/// <summary>
		/// A flag, so it is not yielded even though Cells sits beside it.
		/// </summary>
		public bool? CellsCount { get; set; }

		
		public TableQuery ParentTable { get; set; }

		
		public bool? Index { get; set; }

		[JsonProperty("$where")]
		public TableColumnWhere Where { get; set; }

		/// <summary>
		/// Unmatched JSON keys are kept here.
		/// </summary>
		[JsonExtensionData]
		public Dictionary<string, JToken> UnknownProperties { get; set; }

		IEnumerable<(string, IQueryNode)> IQueryNode.GetChildren()
		{
			if (Cells != null) yield return ("cells", Cells);
			if (ParentTable != null) yield return ("parentTable", ParentTable);
			if (Where != null) yield return ("$where", Where);
		}
	}
}
