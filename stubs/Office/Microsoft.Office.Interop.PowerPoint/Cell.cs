// Stands in for Office (PowerPoint): a table cell, whose shape holds its text and fill, with its borders; and the
// class behind it.
using System;
using System.Linq;
using System.Runtime.InteropServices;
using Microsoft.Office.Core;

namespace Microsoft.Office.Interop.PowerPoint
{
    [ComImport, Guid("9BBCAD33-DF6D-4D3A-88B5-FFFD81BA359A")]
    public interface Cell
    {
        Shape Shape { get; }
        Borders Borders { get; }

        /// <summary>Whether the cell is selected; the stand-in selects no cells.</summary>
        bool Selected { get; }

        /// <summary>Merges the cells from this one to MergeTo into one: the first cell keeps the text of all of them,
        /// a paragraph each.</summary>
        void Merge(Cell MergeTo);

        /// <summary>Splits the merged area this cell begins into NumRows by NumColumns cells again; the stand-in
        /// splits merged cells only, and 1 by 1 leaves a cell as it is.</summary>
        void Split(int NumRows, int NumColumns);
    }

    public class CellClass : Cell
    {
        private readonly TableClass _table;

        internal CellClass(TableClass table, Func<MsoThemeColorIndex, int?> theme)
        {
            _table = table;
            var shape = ShapeClass.ForCell(theme);
            shape.Cell = this;
            Shape = shape;
            Borders = new BordersClass(theme);
        }

        public Shape Shape { get; }
        public Borders Borders { get; }
        public bool Selected => false;

        /// <summary>Where the cell lies on the slide: the box of the merged area it lies in, else its own.</summary>
        internal (float Left, float Top, float Width, float Height) Bounds
        {
            get
            {
                var (row, column) = _table.Find(this);
                var area = _table.Merged.Find(m => m.Row1 <= row && m.Row2 >= row && m.Column1 <= column && m.Column2 >= column);
                if (area == default)
                    area = (row, column, row, column);
                float Sum(float[] sizes, int first, int last) => sizes.Skip(first - 1).Take(last - first + 1).Sum();
                return ((_table.Shape?.Left ?? 0) + Sum(_table.ColumnWidths, 1, area.Column1 - 1), (_table.Shape?.Top ?? 0) + Sum(_table.RowHeights, 1, area.Row1 - 1),
                        Sum(_table.ColumnWidths, area.Column1, area.Column2), Sum(_table.RowHeights, area.Row1, area.Row2));
            }
        }

        public void Merge(Cell MergeTo)
        {
            var (row1, column1) = _table.Find(this);
            var (row2, column2) = _table.Find((CellClass)MergeTo);
            int top = Math.Min(row1, row2), left = Math.Min(column1, column2), bottom = Math.Max(row1, row2), right = Math.Max(column1, column2);
            if (_table.Merged.Exists(m => m.Row1 <= bottom && m.Row2 >= top && m.Column1 <= right && m.Column2 >= left))
                throw new COMException("The cells are merged already.");
            var texts = new System.Collections.Generic.List<string>();
            for (int row = top; row <= bottom; row++)
                for (int column = left; column <= right; column++)
                {
                    var range = _table.Cell(row, column).Shape.TextFrame.TextRange;
                    if (range.Text.Length > 0)
                        texts.Add(range.Text);
                    if (row != top || column != left)
                        range.Text = "";
                }
            _table.Cell(top, left).Shape.TextFrame.TextRange.Text = string.Join("\r", texts);
            _table.Merged.Add((top, left, bottom, right));
        }

        public void Split(int NumRows, int NumColumns)
        {
            var (row, column) = _table.Find(this);
            int area = _table.Merged.FindIndex(m => m.Row1 == row && m.Column1 == column);
            if (area >= 0 && _table.Merged[area].Row2 - row + 1 == NumRows && _table.Merged[area].Column2 - column + 1 == NumColumns)
                _table.Merged.RemoveAt(area);
            else if (NumRows != 1 || NumColumns != 1)
                throw new COMException("The stand-in splits merged cells only, into the cells they were.");
        }
    }
}
