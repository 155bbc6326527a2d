// Stands in for Office (Word): a table's columns, and the class behind it.
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Word
{
    [ComImport, Guid("7927A95D-096A-412C-BBFA-9A845A29A40D")]
    public interface Columns
    {
        int Count { get; }
    }

    public class ColumnsClass : Columns
    {
        internal ColumnsClass(int count)
        {
            Count = count;
        }

        public int Count { get; }
    }
}
