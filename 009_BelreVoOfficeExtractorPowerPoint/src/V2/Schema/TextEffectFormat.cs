/*
 * Text effect settings: font name, size, bold and italic, plus tracking, rotated characters,
 * normalized height and kerned pairs, all nullable.
 */
namespace BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema
{
    using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;

    public class TextEffectFormat
    {
        public bool? FontBold { get; set; }
        public bool? FontItalic { get; set; }
        public float? Tracking { get; set; }
        public bool? RotatedChars { get; set; }
        public bool? NormalizedHeight { get; set; }
        public bool? KernedPairs { get; set; }
        public float? FontSize { get; set; }
        public string FontName { get; set; }
    }
}
