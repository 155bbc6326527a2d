// Stands in for Office (Excel): a sheet's drawing objects.
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Excel
{
    [ComImport, Guid("2A4F4D22-2D8D-46AD-B53A-571D940662EF")]
    public interface Shapes : System.Collections.IEnumerable
    {
        int Count { get; }

        [System.Runtime.CompilerServices.IndexerName("_Default")]
        Shape this[object Index] { get; }
    }
}
