// Stands in for Office (Excel): a named cell style.
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Excel
{
    [ComImport, Guid("3E00B147-F19F-4FF3-B1E1-1F9133C8A499")]
    public interface Style
    {
        string Name { get; }
    }
}
