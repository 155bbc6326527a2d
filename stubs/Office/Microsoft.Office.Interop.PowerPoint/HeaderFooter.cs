// Stands in for Office (PowerPoint): a header, footer, date or slide number of a slide or layout, and the class
// behind it; a new one is hidden and empty.
using System.Runtime.InteropServices;
using Microsoft.Office.Core;

namespace Microsoft.Office.Interop.PowerPoint
{
    [ComImport, Guid("8E4C2A7F-3D91-4B58-A6E0-1C5F9B3D7A42")]
    public interface HeaderFooter
    {
        string Text { get; set; }
        MsoTriState Visible { get; set; }
        MsoTriState UseFormat { get; set; }
        PpDateTimeFormat Format { get; set; }
    }

    public class HeaderFooterClass : HeaderFooter
    {
        public string Text { get; set; } = "";
        public MsoTriState Visible { get; set; } = MsoTriState.msoFalse;
        public MsoTriState UseFormat { get; set; } = MsoTriState.msoFalse;
        public PpDateTimeFormat Format { get; set; } = PpDateTimeFormat.ppDateTimeMdyy;
    }
}
