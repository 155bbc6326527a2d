/*
 * Groups four HeaderFooter items, for date, footer, header and slide number, plus a title-slide
 * display flag.
 */
namespace BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;

public class HeadersFooters
{
    public HeaderFooter DateAndTime { get; set; }

    public bool? DisplayOnTitleSlide { get; set; }

    public HeaderFooter Footer { get; set; }

    public HeaderFooter Header { get; set; }

    public HeaderFooter SlideNumber { get; set; }
}
