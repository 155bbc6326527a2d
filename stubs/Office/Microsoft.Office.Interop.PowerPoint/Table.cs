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

        /// <summary>Gives the table the style of that id; the cells' own formats stay when SaveFormatting is true.</summary>
        void ApplyStyle(string StyleID = "", bool SaveFormatting = false);

        /// <summary>The shape that holds the table.</summary>
        dynamic Parent { get; }
    }

    public class TableClass : Table
    {
        private CellClass[,] _cells;
        private readonly Func<MsoThemeColorIndex, int?> _theme;

        /// <summary>The merged areas, each as its first and last row and column (1-based).</summary>
        internal readonly System.Collections.Generic.List<(int Row1, int Column1, int Row2, int Column2)> Merged =
            new System.Collections.Generic.List<(int, int, int, int)>();

        /// <summary>A table of rows by columns filling width by height; its first row is a header row, its rows
        /// banded, as PowerPoint makes a new table.</summary>
        internal TableClass(int rows, int columns, float width, float height, Func<MsoThemeColorIndex, int?> theme)
        {
            _theme = theme;
            _cells = new CellClass[rows, columns];
            for (int row = 0; row < rows; row++)
                for (int column = 0; column < columns; column++)
                    _cells[row, column] = new CellClass(this, theme);
            RowHeights = Enumerable.Repeat(height / rows, rows).ToArray();
            ColumnWidths = Enumerable.Repeat(width / columns, columns).ToArray();
            Background = new TableBackgroundClass(theme);
        }

        /// <summary>The shape that holds the table (set when the shape is made).</summary>
        internal ShapeClass Shape { get; set; }

        public dynamic Parent => Shape;

        internal int RowCount => _cells.GetLength(0);
        internal int ColumnCount => _cells.GetLength(1);
        internal float[] RowHeights { get; private set; }
        internal float[] ColumnWidths { get; private set; }

        /// <summary>The 1-based row and column of a cell of the table.</summary>
        internal (int Row, int Column) Find(CellClass cell)
        {
            for (int row = 0; row < RowCount; row++)
                for (int column = 0; column < ColumnCount; column++)
                    if (_cells[row, column] == cell)
                        return (row + 1, column + 1);
            throw new COMException("The cell is in another table.");
        }

        /// <summary>Inserts empty rows (or columns) before the 1-based index, or removes that one (count -1); the new
        /// rows are as high as the one before them. Merged areas that the change touches are split.</summary>
        internal void Resize(bool rows, int index, int count)
        {
            int oldRows = RowCount, oldColumns = ColumnCount;
            int newRows = rows ? oldRows + count : oldRows, newColumns = rows ? oldColumns : oldColumns + count;
            if (newRows < 1 || newColumns < 1)
                throw new COMException("A table keeps at least one row and one column.");
            var cells = new CellClass[newRows, newColumns];
            for (int row = 0; row < newRows; row++)
                for (int column = 0; column < newColumns; column++)
                {
                    int line = rows ? row : column;
                    int from = line < index - 1 ? line : count > 0 ? (line < index - 1 + count ? -1 : line - count) : line + 1;
                    cells[row, column] = from < 0 ? new CellClass(this, _theme) : rows ? _cells[from, column] : _cells[row, from];
                }
            _cells = cells;
            var sizes = (rows ? RowHeights : ColumnWidths).ToList();
            if (count > 0)
                sizes.InsertRange(index - 1, Enumerable.Repeat(sizes[Math.Max(0, index - 2)], count));
            else
                sizes.RemoveAt(index - 1);
            if (rows)
                RowHeights = sizes.ToArray();
            else
                ColumnWidths = sizes.ToArray();
            Merged.RemoveAll(m => rows ? m.Row2 >= index : m.Column2 >= index);
        }

        public void ApplyStyle(string StyleID = "", bool SaveFormatting = false)
        {
            if (string.IsNullOrEmpty(StyleID))
                throw new COMException("ApplyStyle needs the id of a table style.");
            Style = new TableStyleClass(StyleID, StyleID);
            if (!SaveFormatting)
                Background = new TableBackgroundClass(_theme);
        }

        public Rows Rows => new RowsClass(this);
        public Columns Columns => new ColumnsClass(this);

        public Cell Cell(int Row, int Column)
        {
            if (Row < 1 || Row > _cells.GetLength(0) || Column < 1 || Column > _cells.GetLength(1))
                throw new COMException("The table has no cell " + Row + ", " + Column + ".");
            return _cells[Row - 1, Column - 1];
        }

        public TableBackground Background { get; private set; }
        public TableStyle Style { get; private set; } = new TableStyleClass("{00000000-0000-0000-0000-000000000001}", "Plain");
        public string Title { get; set; } = "";
        public bool FirstRow { get; set; } = true;
        public bool FirstCol { get; set; }
        public bool LastRow { get; set; }
        public bool LastCol { get; set; }
        public bool HorizBanding { get; set; } = true;
        public bool VertBanding { get; set; }
    }
}
