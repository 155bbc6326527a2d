/*
 * One color: an RGB string, its kind, an optional theme slot, and brightness and tint adjustments,
 * all optional.
 */
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;

namespace BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;

public class ColorFormat
{
    public string Rgb { get; set; }

    public ColorFormatType? Type { get; set; }

    public ColorThemeIndex? ThemeColorIndex { get; set; }

    public float? Brightness { get; set; }

    public float? TintAndShade { get; set; }
}
