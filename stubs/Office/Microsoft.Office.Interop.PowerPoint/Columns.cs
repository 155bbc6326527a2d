// Stands in for Office (PowerPoint): a table's columns, and the class behind it.
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.PowerPoint
{
    [ComImport, Guid("4289ABD6-74D9-4C50-9742-AF5C1378B216")]
    public interface Columns
    {
        int Count { get; }

        /// <summary>A column by its 1-based position.</summary>
        [IndexerName("_Default")]
        Column this[int Index] { get; }

        /// <summary>A new column before BeforeColumn (1-based), or at the end (-1).</summary>
        Column Add(int BeforeColumn = -1);
    }

    public class ColumnsClass : Columns
    {
        private readonly TableClass _table;

        internal ColumnsClass(TableClass table)
        {
            _table = table;
        }

        public int Count => _table.ColumnCount;

        [IndexerName("_Default")]
        public Column this[int Index] => Index >= 1 && Index <= Count ? new ColumnClass(_table, Index) : throw new COMException("The table has no column " + Index + ".");

        public Column Add(int BeforeColumn = -1)
        {
            int at = BeforeColumn < 0 ? Count + 1 : BeforeColumn;
            if (at < 1 || at > Count + 1)
                throw new COMException("The table has no column " + BeforeColumn + ".");
            _table.Resize(false, at, 1);
            return new ColumnClass(_table, at);
        }
    }
}
