/*
 * Character formatting: face names for Latin, complex and East Asian scripts, size, style flags,
 * and nested fill, colors, glow and shadow objects.
 */
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;

namespace BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;

public class Font
{
    public string Name { get; set; }

    public float? Size { get; set; }

    public bool? Bold { get; set; }

    public bool? Italic { get; set; }

    public bool? Underline { get; set; }

    public UnderlineStyle? UnderlineStyle { get; set; }

    /// <summary>
    /// Uses the full FillFormat rather than a ColorFormat, so any fill kind FillFormat covers can
    /// be recorded for the characters.
    /// </summary>
    public FillFormat Fill { get; set; }

    public bool? Superscript { get; set; }

    public bool? Subscript { get; set; }

    public bool? StrikeThrough { get; set; }

    public bool? DoubleStrikeThrough { get; set; }

    public bool? SmallCaps { get; set; }

    public bool? AllCaps { get; set; }

    public string NameComplexScript { get; set; }

    public string NameFarEast { get; set; }

    public ColorFormat UnderlineColor { get; set; }

    public ColorFormat Highlight { get; set; }

    public GlowFormat Glow { get; set; }

    public ShadowFormat Shadow { get; set; }
}
