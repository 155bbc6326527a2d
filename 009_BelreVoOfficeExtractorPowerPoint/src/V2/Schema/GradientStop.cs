/*
 * One gradient stop: color, position and transparency, each optional.
 */
namespace BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;

public class GradientStop
{
    public ColorFormat Color { get; set; }

    public float? Position { get; set; }

    public float? Transparency { get; set; }
}
