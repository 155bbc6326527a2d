// Stands in for Office (Excel): the data labels of a chart's series. The stand-in makes no charts, so
// nothing implements it.
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Excel
{
    [ComImport, Guid("12B55D60-49D5-4F39-A948-5628F1EBA184")]
    public interface DataLabels
    {
        dynamic ShowValue { get; set; }
    }
}
