/*
 * Holds a one-based row and column pair, and the constructor accepts any values without checking.
 */
namespace DMUtilities.Models
{
    public struct Position
    {
        public int RowIndex { get; }

        public int ColumnIndex { get; }

        public Position(int rowIndex, int columnIndex)
        {
            RowIndex = rowIndex;
            ColumnIndex = columnIndex;
        }
    }
}
