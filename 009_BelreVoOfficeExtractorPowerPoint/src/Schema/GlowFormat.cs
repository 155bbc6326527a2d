/*
 * Glow effect: radius, a nested color and transparency, all optional.
 */
namespace BelreVo.OfficeExtractor.PowerPoint.Core.Schema
{
    public class GlowFormat
    {
        public float? Radius { get; set; }
        public ColorFormat Color { get; set; }
        public float? Transparency { get; set; }
    }
}
