/*
 * One gradient stop: a nested color with its position and transparency.
 */
namespace BelreVo.OfficeExtractor.PowerPoint.Core.Schema
{
    public class GradientStop
    {
        public ColorFormat Color { get; set; }
        public float? Position { get; set; }
        public float? Transparency { get; set; }
    }
}
