// Stands in for Office (PowerPoint): a table's rows, and the class behind it.
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.PowerPoint
{
    [ComImport, Guid("9E0019AE-8A95-4CEB-ACB9-C33C99A8182D")]
    public interface Rows
    {
        int Count { get; }

        [System.Runtime.CompilerServices.IndexerName("_Default")]
        Row this[int Index] { get; }
    }

    [ComImport, Guid("80e44fa4-a150-4166-b491-1bb1a9349e38")]
    public interface Row
    {
        float Height { get; set; }
    }

    public class RowClass : Row
    {
        public float Height { get; set; } = 40;
    }

    public class RowsClass : Rows
    {
        private readonly RowClass[] _items;

        internal RowsClass(int count)
        {
            Count = count;
            _items = new RowClass[count];
            for (int i = 0; i < count; i++)
                _items[i] = new RowClass();
        }

        [System.Runtime.CompilerServices.IndexerName("_Default")]
        public Row this[int Index] => Index >= 1 && Index <= Count ? _items[Index - 1] : throw new COMException("No row " + Index + ".");

        public int Count { get; }
    }
}
