using System.Collections;

namespace DMUtilities.ExcelAccess.Base
{
  /// <summary>
  /// Enumeration yields the same per-cell formats that the indexer returns.
  /// </summary>
  public interface IExcelCellsFormat : IEnumerable
  {
    /// <summary>
    /// Returns the number of cells in the collection.
    /// </summary>
    int Count { get; }

    IExcelRangeFormat this[int index] { get; }
  }
}
