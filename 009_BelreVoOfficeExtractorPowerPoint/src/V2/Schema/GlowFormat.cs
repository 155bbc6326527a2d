/*
 * Glow effect: radius, a color and transparency, each optional.
 */
namespace BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;

public class GlowFormat
{
    public float? Radius { get; set; }

    public ColorFormat Color { get; set; }

    public float? Transparency { get; set; }
}
