/*
 * A color as an RGB string plus type, theme index, brightness and tint values; any may be null
 * independently.
 */
namespace BelreVo.OfficeExtractor.PowerPoint.Core.Schema
{
    using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;

    public class ColorFormat
    {
        public string Rgb { get; set; }
        public ColorFormatType? Type { get; set; }
        public ColorThemeIndex? ThemeColorIndex { get; set; }
        public float? Brightness { get; set; }
        public float? TintAndShade { get; set; }
    }
}
