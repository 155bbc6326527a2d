// Stands in for Office (PowerPoint): a table shape's rows, columns and cells, its style and background; and the class
// behind it.
using System;
using System.Linq;
using System.Runtime.InteropServices;
using Microsoft.Office.Core;

namespace Microsoft.Office.Interop.PowerPoint
{
    [ComImport, Guid("9C431E9F-576F-46D9-B052-4843E8EB977C")]
    public interface Table
    {
        Rows Rows { get; }
        Columns Columns { get; }

        /// <summary>The cell at a 1-based row and column.</summary>
        Cell Cell(int Row, int Column);

        TableBackground Background { get; }
        TableStyle Style { get; }
        string Title { get; set; }
        bool FirstRow { get; set; }
        bool FirstCol { get; set; }
        bool LastRow { get; set; }
        bool LastCol { get; set; }
        bool HorizBanding { get; set; }
        bool VertBanding { get; set; }
    }

    public class TableClass : Table
    {
        private readonly CellClass[,] _cells;

        /// <summary>A table of rows by columns filling width by height; its first row is a header row, its rows
        /// banded, as PowerPoint makes a new table.</summary>
        internal TableClass(int rows, int columns, float width, float height, Func<MsoThemeColorIndex, int?> theme)
        {
            _cells = new CellClass[rows, columns];
            for (int row = 0; row < rows; row++)
                for (int column = 0; column < columns; column++)
                    _cells[row, column] = new CellClass(theme);
            RowHeights = Enumerable.Repeat(height / rows, rows).ToArray();
            ColumnWidths = Enumerable.Repeat(width / columns, columns).ToArray();
            Background = new TableBackgroundClass(theme);
        }

        internal int RowCount => _cells.GetLength(0);
        internal int ColumnCount => _cells.GetLength(1);
        internal float[] RowHeights { get; }
        internal float[] ColumnWidths { get; }

        public Rows Rows => new RowsClass(this);
        public Columns Columns => new ColumnsClass(this);

        public Cell Cell(int Row, int Column)
        {
            if (Row < 1 || Row > _cells.GetLength(0) || Column < 1 || Column > _cells.GetLength(1))
                throw new COMException("The table has no cell " + Row + ", " + Column + ".");
            return _cells[Row - 1, Column - 1];
        }

        public TableBackground Background { get; }
        public TableStyle Style { get; } = new TableStyleClass("{00000000-0000-0000-0000-000000000001}", "Plain");
        public string Title { get; set; } = "";
        public bool FirstRow { get; set; } = true;
        public bool FirstCol { get; set; }
        public bool LastRow { get; set; }
        public bool LastCol { get; set; }
        public bool HorizBanding { get; set; } = true;
        public bool VertBanding { get; set; }
    }
}
