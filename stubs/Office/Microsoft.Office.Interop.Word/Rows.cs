// Stands in for Office (Word): a table's rows, and the class behind it.
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Word
{
    [ComImport, Guid("6AEE88E6-32F9-443B-8439-183254B67012")]
    public interface Rows
    {
        int Count { get; }

        /// <summary>A row by its 1-based position.</summary>
        [IndexerName("_Default")]
        Row this[int Index] { get; }
    }

    public class RowsClass : Rows
    {
        private readonly float[] _heights;

        internal RowsClass(float[] heights)
        {
            _heights = heights;
        }

        public int Count => _heights.Length;

        [IndexerName("_Default")]
        public Row this[int Index] => Index >= 1 && Index <= Count ? new RowClass(_heights, Index) : throw new COMException("The table has no row " + Index + ".");
    }
}
