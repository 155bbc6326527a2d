/*
 * Character formatting: name, size, style flags, caps and script variants, plus nested fill,
 * underline and highlight colors, glow and shadow. Each nested object may be null on its own.
 */
namespace BelreVo.OfficeExtractor.PowerPoint.Core.Schema
{
    using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;

    public class Font
    {
        public string Name { get; set; }
        public float? Size { get; set; }
        public bool? Bold { get; set; }
        public bool? Italic { get; set; }
        public bool? Underline { get; set; }
        public UnderlineStyle? UnderlineStyle { get; set; }
        public FillFormat Fill { get; set; }
        public bool? Superscript { get; set; }
        public bool? Subscript { get; set; }
        public bool? StrikeThrough { get; set; }
        public bool? DoubleStrikeThrough { get; set; }        
        public bool? SmallCaps { get; set; }
        public bool? AllCaps { get; set; }
        /// <summary>
        /// NameComplexScript and NameFarEast are separate from Name; none falls back to another
        /// here.
        /// </summary>
        public string NameComplexScript { get; set; }
        public string NameFarEast { get; set; }
        public ColorFormat UnderlineColor { get; set; }
        public ColorFormat Highlight { get; set; }
        public GlowFormat Glow { get; set; }
        public ShadowFormat Shadow { get; set; }

    }
}
