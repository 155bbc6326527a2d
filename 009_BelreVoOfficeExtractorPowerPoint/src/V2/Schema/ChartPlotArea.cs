/*
 * Plot area bounds given twice: outer Top, Left, Width and Height, and the Inside variants, all
 * nullable doubles.
 */
namespace BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;

public class ChartPlotArea
{
    public double? Top { get; set; }

    public double? Left { get; set; }

    public double? Width { get; set; }

    public double? Height { get; set; }

    public double? InsideTop { get; set; }

    public double? InsideLeft { get; set; }

    public double? InsideWidth { get; set; }

    public double? InsideHeight { get; set; }
}
