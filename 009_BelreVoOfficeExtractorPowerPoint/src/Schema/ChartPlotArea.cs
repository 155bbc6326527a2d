/*
 * Outer and inside bounds of the plot area as nullable doubles; the Inside values form a second
 * rectangle kept alongside the outer one, not computed from it.
 */
namespace BelreVo.OfficeExtractor.PowerPoint.Core.Schema
{
    using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;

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
}
