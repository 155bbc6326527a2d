/*
 * Shadow effect: blur, offsets, size, transparency, visibility and obscured flags, type, style,
 * color and rotation with the shape; Font reuses it for its Shadow.
 */
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;

namespace BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;

public class ShadowFormat
{
    public float? Blur { get; set; }

    public bool? RotateWithShape { get; set; }

    public float? Transparency { get; set; }

    public float? OffsetX { get; set; }

    public float? OffsetY { get; set; }

    public float? Size { get; set; }

    public bool? Visible { get; set; }

    public bool? Obscured { get; set; }

    public ShadowType? Type { get; set; }

    public ColorFormat ForeColor { get; set; }

    public ShadowStyle? Style { get; set; }
}
