// Stands in for Office (Word): a table's columns, and the class behind it.
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Word
{
    [ComImport, Guid("7927A95D-096A-412C-BBFA-9A845A29A40D")]
    public interface Columns
    {
        int Count { get; }

        /// <summary>A column by its 1-based position.</summary>
        [IndexerName("_Default")]
        Column this[int Index] { get; }
    }

    public class ColumnsClass : Columns
    {
        private readonly TableClass _table;

        internal ColumnsClass(TableClass table)
        {
            _table = table;
        }

        public int Count => _table.Widths.Length;

        [IndexerName("_Default")]
        public Column this[int Index] => Index >= 1 && Index <= Count ? new ColumnClass(_table, Index) : throw new COMException("The table has no column " + Index + ".");
    }
}
