namespace BelreVo.SDM.Lib.Models
{
    /// <summary>Which way to move from a line of text.</summary>
    public enum Direction
    {
        Up,
        Down,
        Previous = Up,
        Next = Down
    }

    /// <summary>How a text selection is drawn.</summary>
    public enum HighlightStyle
    {
        Rectangle
    }

    /// <summary>A table cell's place: page, table on the page, row and column.</summary>
    public struct TableElementInfo
    {
        public TableElementInfo(int pageNumber, int tableIndex, int rowIndex, int columnIndex)
        {
            PageNumber = pageNumber;
            TableIndex = tableIndex;
            TableRowIndex = rowIndex;
            TableColumnIndex = columnIndex;
        }

        public int PageNumber { get; }

        public int TableIndex { get; }

        public int TableRowIndex { get; }

        public int TableColumnIndex { get; }
    }

    /// <summary>Table cells are the same when page, table, row and column match.</summary>
    public class TableTextExtentIDEqualityComparer : System.Collections.Generic.IEqualityComparer<TableElementInfo>
    {
        public bool Equals(TableElementInfo x, TableElementInfo y) =>
            x.PageNumber == y.PageNumber && x.TableIndex == y.TableIndex && x.TableRowIndex == y.TableRowIndex && x.TableColumnIndex == y.TableColumnIndex;

        public int GetHashCode(TableElementInfo obj) =>
            ((obj.PageNumber * 397 ^ obj.TableIndex) * 397 ^ obj.TableRowIndex) * 397 ^ obj.TableColumnIndex;
    }
}
