/*
 * Paragraph layout: alignment, bullet settings, line-break flags, spacing, direction, indent level
 * and indents, each optional.
 */
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;

namespace BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;

public class ParagraphFormat
{
    public ParagraphAlignment? Alignment { get; set; }

    public BaselineAlignment? BaseLineAlignment { get; set; }

    public BulletFormat BulletFormat { get; set; }

    public bool? FarEastLineBreakControl { get; set; }

    public bool? HangingPunctuation { get; set; }

    public bool? LineRuleAfter { get; set; }

    public bool? LineRuleBefore { get; set; }

    public bool? LineRuleWithin { get; set; }

    public bool? WordWrap { get; set; }

    /// <summary>
    /// Spacing values are bare floats; their units, and whether the LineRule flags change how they
    /// are read, are not set by this class.
    /// </summary>
    public float? SpaceBefore { get; set; }

    public float? SpaceWithin { get; set; }

    public float? SpaceAfter { get; set; }

    public TextDirection? TextDirection { get; set; }

    /// <summary>
    /// IndentLevel is an integer, kept apart from the three float indent distances below.
    /// </summary>
    public int? IndentLevel { get; set; }

    public float? FirstLineIndent { get; set; }

    public float? LeftIndent { get; set; }

    public float? RightIndent { get; set; }
}
