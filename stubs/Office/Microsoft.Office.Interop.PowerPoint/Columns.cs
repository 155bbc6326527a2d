// Stands in for Office (PowerPoint): a table's columns, and the class behind it.
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.PowerPoint
{
    [ComImport, Guid("4289ABD6-74D9-4C50-9742-AF5C1378B216")]
    public interface Columns
    {
        int Count { get; }

        [System.Runtime.CompilerServices.IndexerName("_Default")]
        Column this[int Index] { get; }
    }

    [ComImport, Guid("f9ac16e6-243d-4692-9c96-7773701435c9")]
    public interface Column
    {
        float Width { get; set; }
    }

    public class ColumnClass : Column
    {
        public float Width { get; set; } = 120;
    }

    public class ColumnsClass : Columns
    {
        private readonly ColumnClass[] _items;

        internal ColumnsClass(int count)
        {
            Count = count;
            _items = new ColumnClass[count];
            for (int i = 0; i < count; i++)
                _items[i] = new ColumnClass();
        }

        [System.Runtime.CompilerServices.IndexerName("_Default")]
        public Column this[int Index] => Index >= 1 && Index <= Count ? _items[Index - 1] : throw new COMException("No column " + Index + ".");

        public int Count { get; }
    }
}
