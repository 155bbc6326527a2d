/*
 * Position and size of a chart's outer area, each value nullable.
 */
namespace BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;

public class ChartArea
{
    public double? Top { get; set; }

    public double? Left { get; set; }

    public double? Width { get; set; }

    public double? Height { get; set; }
}
