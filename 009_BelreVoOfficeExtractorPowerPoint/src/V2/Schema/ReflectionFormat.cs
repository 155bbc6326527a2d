/*
 * Reflection effect: blur, offset, transparency, size and reflection type, each optional.
 */
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;

namespace BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;

public class ReflectionFormat
{
    public float? Blur { get; set; }

    public float? Offset { get; set; }

    public float? Transparency { get; set; }

    public float? Size { get; set; }

    public ReflectionType? Type { get; set; }
}
