/*
 * Chart area position and size, as nullable doubles rather than the floats shapes use.
 */
namespace BelreVo.OfficeExtractor.PowerPoint.Core.Schema
{
    public class ChartArea
    {
        public double? Top { get; set; }        
        public double? Left { get; set; }
        public double? Width { get; set; }
        public double? Height { get; set; }
    }
}
