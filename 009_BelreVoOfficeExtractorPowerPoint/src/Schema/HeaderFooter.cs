/*
 * One header or footer item: text, a date-time format, a UseFormat flag, and visibility.
 */
namespace BelreVo.OfficeExtractor.PowerPoint.Core.Schema
{
    using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;

    public class HeaderFooter
    {
        public DateTimeFormat? Format { get; set; }
        public string Text { get; set; }
        public bool? UseFormat { get; set; }
        public bool? Visible { get; set; }
    }
}
