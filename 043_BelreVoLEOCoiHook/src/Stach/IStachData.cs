/*
 * Stach table data as value and header grids with row and column IDs, plus lookups for column
 * labels, a single column's data, and row or column metadata.
 */
using System.Collections.Generic;

namespace BelreVo.LEO.CoiHook.Stach
{
  public interface IStachData
  {
    StachType TableType { get; }

    object[,] Values { get; }
    object[,] Headers { get; }
    string[] RowIDs { get; }
    string[] ColumnIDs { get; }
    int RowCount { get; }
    int ColCount { get; }
    string[] ColumnLabels(bool useNameIfNoDescription);
    object[] ColumnDataForId(string columnId);
    List<string> GetMetadataForRowsOrColumns(string[] rowOrColumnIds, MetadataFor layout);
  }
}
