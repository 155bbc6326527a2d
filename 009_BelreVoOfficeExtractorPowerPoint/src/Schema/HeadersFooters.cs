/*
 * Groups the date, footer, header and slide-number items, each a HeaderFooter that may be null,
 * plus a title-slide flag.
 */
namespace BelreVo.OfficeExtractor.PowerPoint.Core.Schema
{
    using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;

    public class HeadersFooters
    {
        public HeaderFooter DateAndTime { get; set; }
        public bool? DisplayOnTitleSlide { get; set; }
        public HeaderFooter Footer { get; set; }
        public HeaderFooter Header { get; set; }
        public HeaderFooter SlideNumber { get; set; }
    }
}
