// Stands in for Office (Excel): a table's style (ListObject.TableStyle). The stand-in makes no tables, so nothing
// implements it.
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Excel
{
    [ComImport, Guid("55051F01-1088-44F4-B5D2-1DBB29D1C469")]
    public interface TableStyle
    {
        string Name { get; }
    }
}
