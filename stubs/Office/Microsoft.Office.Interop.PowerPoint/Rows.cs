// Stands in for Office (PowerPoint): a table's rows, and the class behind it.
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.PowerPoint
{
    [ComImport, Guid("9E0019AE-8A95-4CEB-ACB9-C33C99A8182D")]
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
