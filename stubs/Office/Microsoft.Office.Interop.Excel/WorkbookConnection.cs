// Stands in for Office (Excel): a workbook's data connection. The stand-in makes none, so nothing implements it.
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Excel
{
    [ComImport, Guid("B4F77B4C-514A-4E5B-AA49-7E3142FF6D68")]
    public interface WorkbookConnection
    {
        string Name { get; }
        string Description { get; }
        XlConnectionType Type { get; }
    }
}
