// Stands in for Office (PowerPoint): a table's rows, and the class behind it.
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.PowerPoint
{
    [ComImport, Guid("9E0019AE-8A95-4CEB-ACB9-C33C99A8182D")]
    public interface Rows
    {
        int Count { get; }

        /// <summary>A row by its 1-based position.</summary>
        [IndexerName("_Default")]
        Row this[int Index] { get; }

        /// <summary>A new row before BeforeRow (1-based), or at the end (-1).</summary>
        Row Add(int BeforeRow = -1);
    }

    public class RowsClass : Rows
    {
        private readonly TableClass _table;

        internal RowsClass(TableClass table)
        {
            _table = table;
        }

        public int Count => _table.RowCount;

        [IndexerName("_Default")]
        public Row this[int Index] => Index >= 1 && Index <= Count ? new RowClass(_table, Index) : throw new COMException("The table has no row " + Index + ".");

        public Row Add(int BeforeRow = -1)
        {
            int at = BeforeRow < 0 ? Count + 1 : BeforeRow;
            if (at < 1 || at > Count + 1)
                throw new COMException("The table has no row " + BeforeRow + ".");
            _table.Resize(true, at, 1);
            return new RowClass(_table, at);
        }
    }
}
