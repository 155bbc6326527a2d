/*
 * Holds only a chart title's text, which may be null.
 */
namespace BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;

public class ChartTitle
{
    public string Text { get; set; }
}
