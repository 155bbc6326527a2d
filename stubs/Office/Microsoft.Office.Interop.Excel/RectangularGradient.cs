// Stands in for Office (Excel): a cell fill's rectangular gradient. The stand-in fills cells with plain colours only, so nothing implements it.
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Excel
{
    [ComImport, Guid("61603783-A5D9-46D7-9DE2-0D27DD3BCD66")]
    public interface RectangularGradient
    {
        double RectangleLeft { get; set; }
        double RectangleRight { get; set; }
        double RectangleTop { get; set; }
        double RectangleBottom { get; set; }
        ColorStops ColorStops { get; }
    }
}
