// Stands in for Office (Excel): a column of a table. The stand-in makes no tables, so nothing implements it.
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Excel
{
    [ComImport, Guid("5CDC815D-D13B-4951-ABFB-461D7A406625")]
    public interface ListColumn
    {
        string Name { get; }
    }
}
