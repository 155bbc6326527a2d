// Stands in for Office (Excel): a table's columns. The stand-in makes no tables, so nothing implements it.
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Excel
{
    [ComImport, Guid("3F00BB00-5577-40FF-84D8-BBB3FCA3CD03")]
    public interface ListColumns : System.Collections.IEnumerable
    {
        int Count { get; }
    }
}
