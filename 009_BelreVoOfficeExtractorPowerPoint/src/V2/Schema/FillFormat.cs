using System.Collections.Generic;
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;

namespace BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;

/// <summary>
/// Describes a fill in one flat class: a Type plus fields for colors, pattern, texture and
/// gradient, all optional; the same class serves as CustomLayout.Background and Font.Fill.
/// </summary>
public class FillFormat
{
    public FillType? Type { get; set; }

    public ColorFormat ForeColor { get; set; }

    public ColorFormat BackColor { get; set; }

    public float? Transparency { get; set; }

    public PatternType? Pattern { get; set; }

    public string TextureName { get; set; }

    public TextureType? TextureType { get; set; }

    public float? TextureOffsetX { get; set; }

    public float? TextureOffsetY { get; set; }

    public TextureAlignment? TextureAlignment { get; set; }

    public float? TextureHorizontalScale { get; set; }

    public float? TextureVerticalScale { get; set; }

    public bool? TextureTile { get; set; }

    public bool? RotateWithShape { get; set; }

    public GradientColorType? GradientColorType { get; set; }

    public GradientStyleType? GradientStyle { get; set; }

    public int? GradientVariant { get; set; }

    public float? GradientAngle { get; set; }

    /// <summary>
    /// Per-stop colors, positions and transparencies, kept beside the single GradientAngle,
    /// GradientStyle and GradientVariant values that describe the gradient as a whole.
    /// </summary>
    public IList<GradientStop> GradientStops { get; set; }

    public bool? Visible { get; set; }
}
