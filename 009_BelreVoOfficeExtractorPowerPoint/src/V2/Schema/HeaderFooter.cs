/*
 * One header or footer item: text, date format, plus use-format and visibility flags.
 */
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;

namespace BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;

public class HeaderFooter
{
    public DateTimeFormat? Format { get; set; }

    public string Text { get; set; }

    public bool? UseFormat { get; set; }

    public bool? Visible { get; set; }
}
