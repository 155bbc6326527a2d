// Stands in for Office (Word): a table column's width, and the class behind it.
using System;
using System.Drawing;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Word
{
    [ComImport, Guid("F873C489-4A6E-4E28-95CC-4D28C6CEA246")]
    public interface Column
    {
        /// <summary>The column's width in points.</summary>
        float Width { get; set; }

        /// <summary>The column narrowed or widened to its widest cell text.</summary>
        void AutoFit();
    }

    public class ColumnClass : Column
    {
        /// <summary>A cell's space left and right of its text, in points.</summary>
        private const float CellPadding = 5.4f;

        private readonly TableClass _table;
        private readonly int _index;

        internal ColumnClass(TableClass table, int index)
        {
            _table = table;
            _index = index;
        }

        public float Width
        {
            get => _table.Widths[_index - 1];
            set => _table.Widths[_index - 1] = value;
        }

        /// <summary>Measures each cell's text in the stand-in's 12-point font.</summary>
        public void AutoFit()
        {
            float widest = 0;
            using (var bitmap = new Bitmap(1, 1))
            using (var graphics = Graphics.FromImage(bitmap))
            using (var font = new System.Drawing.Font(FontFamily.GenericSerif, 12f, GraphicsUnit.Point))
            {
                graphics.PageUnit = GraphicsUnit.Point;
                for (int row = 1; row <= _table.Rows.Count; row++)
                    widest = Math.Max(widest, graphics.MeasureString(_table.Cell(row, _index).Range.Text.TrimEnd('\r', '\a'), font).Width);
            }
            Width = widest + 2 * CellPadding;
        }
    }
}
