// Stands in for Office (PowerPoint): the cells of a table's row or column, and the class behind it.
using System.Collections;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using Microsoft.Office.Core;

namespace Microsoft.Office.Interop.PowerPoint
{
    /// <summary>
    /// Keeps the cells it is given as a fixed array, so the set of cells is settled when the range
    /// is built; Borders and its indexer build fresh wrappers on each read, which hold no values of
    /// their own and reach through to the cells' own border lines and colours.
    /// </summary>
    [ComImport, Guid("D5A1E7C3-8B46-4F92-A3D7-0C9E2B6F4A15")]
    public interface CellRange : IEnumerable
    {
        int Count { get; }

        /// <summary>A cell by its 1-based position.</summary>
        [IndexerName("_Default")]
        Cell this[int Index] { get; }

        /// <summary>The borders of all the cells: a side read is the first cell's, a side set is every cell's.</summary>
        Borders Borders { get; }
    }

    public class CellRangeClass : CellRange
    {
        private readonly Cell[] _cells;

        internal CellRangeClass(Cell[] cells)
        {
            _cells = cells;
        }

        public int Count => _cells.Length;

        [IndexerName("_Default")]
        public Cell this[int Index] => Index >= 1 && Index <= Count ? _cells[Index - 1] : throw new COMException("No cell " + Index + ".");

        public Borders Borders => new CellRangeBorders(_cells);

        public IEnumerator GetEnumerator() => _cells.GetEnumerator();

        private class CellRangeBorders : Borders
        {
            private readonly Cell[] _cells;

            internal CellRangeBorders(Cell[] cells)
            {
                _cells = cells;
            }

            public int Count => _cells[0].Borders.Count;

            [IndexerName("_Default")]
            public LineFormat this[PpBorderType BorderType] => new Lines(System.Array.ConvertAll(_cells, c => c.Borders[BorderType]));
        }

        /// <summary>One side of several cells: read from the first, set on all.</summary>
        private class Lines : LineFormat
        {
            private readonly LineFormat[] _lines;

            internal Lines(LineFormat[] lines)
            {
                _lines = lines;
                ForeColor = new Colors(System.Array.ConvertAll(lines, l => l.ForeColor));
                BackColor = new Colors(System.Array.ConvertAll(lines, l => l.BackColor));
            }

            private void Set(System.Action<LineFormat> set) => System.Array.ForEach(_lines, set);

            public ColorFormat ForeColor { get; }
            public ColorFormat BackColor { get; }
            public MsoTriState Visible { get => _lines[0].Visible; set => Set(l => l.Visible = value); }
            public float Weight { get => _lines[0].Weight; set => Set(l => l.Weight = value); }
            public float Transparency { get => _lines[0].Transparency; set => Set(l => l.Transparency = value); }
            public MsoLineDashStyle DashStyle { get => _lines[0].DashStyle; set => Set(l => l.DashStyle = value); }
            public MsoLineStyle Style { get => _lines[0].Style; set => Set(l => l.Style = value); }
            public MsoPatternType Pattern { get => _lines[0].Pattern; set => Set(l => l.Pattern = value); }
            public MsoTriState InsetPen { get => _lines[0].InsetPen; set => Set(l => l.InsetPen = value); }
            public MsoArrowheadStyle BeginArrowheadStyle { get => _lines[0].BeginArrowheadStyle; set => Set(l => l.BeginArrowheadStyle = value); }
            public MsoArrowheadLength BeginArrowheadLength { get => _lines[0].BeginArrowheadLength; set => Set(l => l.BeginArrowheadLength = value); }
            public MsoArrowheadWidth BeginArrowheadWidth { get => _lines[0].BeginArrowheadWidth; set => Set(l => l.BeginArrowheadWidth = value); }
            public MsoArrowheadStyle EndArrowheadStyle { get => _lines[0].EndArrowheadStyle; set => Set(l => l.EndArrowheadStyle = value); }
            public MsoArrowheadLength EndArrowheadLength { get => _lines[0].EndArrowheadLength; set => Set(l => l.EndArrowheadLength = value); }
            public MsoArrowheadWidth EndArrowheadWidth { get => _lines[0].EndArrowheadWidth; set => Set(l => l.EndArrowheadWidth = value); }
        }

        /// <summary>One colour of several lines: read from the first, set on all.</summary>
        private class Colors : ColorFormat
        {
            private readonly ColorFormat[] _colors;

            internal Colors(ColorFormat[] colors)
            {
                _colors = colors;
            }

            public int RGB { get => _colors[0].RGB; set => System.Array.ForEach(_colors, c => c.RGB = value); }
            public MsoColorType Type => _colors[0].Type;
            public MsoThemeColorIndex ObjectThemeColor { get => _colors[0].ObjectThemeColor; set => System.Array.ForEach(_colors, c => c.ObjectThemeColor = value); }
            public float TintAndShade { get => _colors[0].TintAndShade; set => System.Array.ForEach(_colors, c => c.TintAndShade = value); }
            public float Brightness { get => _colors[0].Brightness; set => System.Array.ForEach(_colors, c => c.Brightness = value); }
        }
    }
}
