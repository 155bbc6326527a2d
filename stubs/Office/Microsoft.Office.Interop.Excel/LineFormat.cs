// Stands in for Office (Excel): the line around a drawing object, and the class behind it. The stand-in
// draws none: the line keeps whether it is shown.
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Excel
{
    [ComImport, Guid("FDBA9A52-998D-47C8-8350-919CA9A4FC12")]
    public interface LineFormat
    {
        Microsoft.Office.Core.MsoTriState Visible { get; set; }
    }

    public class LineFormatClass : LineFormat
    {
        public Microsoft.Office.Core.MsoTriState Visible { get; set; } = Microsoft.Office.Core.MsoTriState.msoTrue;
    }
}
