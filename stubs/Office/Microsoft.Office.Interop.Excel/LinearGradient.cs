// Stands in for Office (Excel): a cell fill's linear gradient. The stand-in fills cells with plain colours only, so nothing implements it.
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Excel
{
    [ComImport, Guid("C5D2555D-F099-4714-A967-5D245ECB3AA9")]
    public interface LinearGradient
    {
        double Degree { get; set; }
        ColorStops ColorStops { get; }
    }
}
