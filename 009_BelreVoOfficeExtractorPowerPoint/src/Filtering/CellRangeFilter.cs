/*
 * Tests whether a cell falls in an inclusive row and column range whose unset bounds fall back to
 * the table's edges.
 */
namespace BelreVo.OfficeExtractor.PowerPoint.Core.Filtering
{
    public class CellRangeFilter
    {
        public int? StartRowIndex { get; set; }

        public int? EndRowIndex { get; set; }

        public int? StartColumnIndex { get; set; }

        public int? EndColumnIndex { get; set; }

        public bool ContainsCell(int rowIndex, int colIndex, int totalRows, int totalCols)
        {
            int startRow = StartRowIndex ?? 0;
            // With EndRowIndex unset, totalRows 5 makes the last row 4, while totalRows 0 gives
            // -1, so no row matches.
            int endRow = EndRowIndex ?? totalRows - 1;
            int startCol = StartColumnIndex ?? 0;
            int endCol = EndColumnIndex ?? totalCols - 1;

            return rowIndex >= startRow && rowIndex <= endRow && colIndex >= startCol && colIndex <= endCol;
        }
    }
}
