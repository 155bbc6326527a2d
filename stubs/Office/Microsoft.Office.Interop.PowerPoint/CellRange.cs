// Stands in for Office (PowerPoint): the cells of a table's row or column, and the class behind it.
using System.Collections;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.PowerPoint
{
    [ComImport, Guid("D5A1E7C3-8B46-4F92-A3D7-0C9E2B6F4A15")]
    public interface CellRange : IEnumerable
    {
        int Count { get; }

        /// <summary>A cell by its 1-based position.</summary>
        [IndexerName("_Default")]
        Cell this[int Index] { get; }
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

        public IEnumerator GetEnumerator() => _cells.GetEnumerator();
    }
}
