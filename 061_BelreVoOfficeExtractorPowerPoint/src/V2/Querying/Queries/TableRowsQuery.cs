/*
 * Query node for a table row. It holds flags for height, cell count and index, a nested cells
 * query, a parent-table query, and an optional "$where" filter. GetChildren yields cells, parent
 * table and filter in that order, each only when set.
 */
using System.Collections.Generic;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries
{
	public class TableRowsQuery : IQueryNode
	{
		
		public bool? Height { get; set; }

		
		/// <summary>
		/// Yielded as "cells". Its ParentRow can lead back to this type.
		/// </summary>
		public TableCellsQuery Cells { get; set; }

		
		public bool? CellsCount { get; set; }

		
		public TableQuery ParentTable { get; set; }

		
		public bool? Index { get; set; }

		[JsonProperty("$where")]
		public TableRowWhere Where { get; set; }

		/// <summary>
		/// Holds any unmatched JSON keys.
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
