// Stands in for Office (PowerPoint): a table shape's rows, columns and cells, and the class behind it.
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.PowerPoint
{
    [ComImport, Guid("9C431E9F-576F-46D9-B052-4843E8EB977C")]
    public interface Table
    {
        Rows Rows { get; }
        Columns Columns { get; }

        /// <summary>The cell at a 1-based row and column.</summary>
        Cell Cell(int Row, int Column);
    }

    public class TableClass : Table
    {
        private readonly CellClass[,] _cells;

        internal TableClass(int rows, int columns)
        {
            _cells = new CellClass[rows, columns];
            for (int row = 0; row < rows; row++)
                for (int column = 0; column < columns; column++)
                    _cells[row, column] = new CellClass();
        }

        private RowsClass _rows;
        private ColumnsClass _columns;

        public Rows Rows => _rows ?? (_rows = new RowsClass(_cells.GetLength(0)));
        public Columns Columns => _columns ?? (_columns = new ColumnsClass(_cells.GetLength(1)));

        public Cell Cell(int Row, int Column)
        {
            if (Row < 1 || Row > _cells.GetLength(0) || Column < 1 || Column > _cells.GetLength(1))
                throw new COMException("The table has no cell " + Row + ", " + Column + ".");
            return _cells[Row - 1, Column - 1];
        }
    }
}
