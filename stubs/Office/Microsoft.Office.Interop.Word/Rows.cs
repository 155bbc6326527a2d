// Stands in for Office (Word): a table's rows, and the class behind it.
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Word
{
    [ComImport, Guid("6AEE88E6-32F9-443B-8439-183254B67012")]
    public interface Rows
    {
        int Count { get; }
    }

    public class RowsClass : Rows
    {
        internal RowsClass(int count)
        {
            Count = count;
        }

        public int Count { get; }
    }
}
