// Stands in for Office (Excel): a colour stop of a gradient. The stand-in draws no gradients, so nothing implements it.
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Excel
{
    [ComImport, Guid("3A0B89EC-F2A8-4114-872A-9BC1EA6EBAFA")]
    public interface ColorStop
    {
        dynamic Position { get; set; }
        dynamic Color { get; set; }
        dynamic ThemeColor { get; set; }
        dynamic TintAndShade { get; set; }
    }
}
