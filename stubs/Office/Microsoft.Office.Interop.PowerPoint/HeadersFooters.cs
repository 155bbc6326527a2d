// Stands in for Office (PowerPoint): the headers and footers of a slide or layout, and the class behind it.
using System.Runtime.InteropServices;
using Microsoft.Office.Core;

namespace Microsoft.Office.Interop.PowerPoint
{
    [ComImport, Guid("1D7B5E3A-9C46-4F20-B8D1-6A2E4C8F0B35")]
    public interface HeadersFooters
    {
        HeaderFooter DateAndTime { get; }
        HeaderFooter Footer { get; }
        HeaderFooter Header { get; }
        HeaderFooter SlideNumber { get; }
        MsoTriState DisplayOnTitleSlide { get; set; }
    }

    public class HeadersFootersClass : HeadersFooters
    {
        public HeaderFooter DateAndTime { get; } = new HeaderFooterClass();
        public HeaderFooter Footer { get; } = new HeaderFooterClass();
        public HeaderFooter Header { get; } = new HeaderFooterClass();
        public HeaderFooter SlideNumber { get; } = new HeaderFooterClass();
        public MsoTriState DisplayOnTitleSlide { get; set; } = MsoTriState.msoTrue;
    }
}
