// Stands in for Office (PowerPoint): a table's columns, and the class behind it.
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.PowerPoint
{
    [ComImport, Guid("4289ABD6-74D9-4C50-9742-AF5C1378B216")]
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
