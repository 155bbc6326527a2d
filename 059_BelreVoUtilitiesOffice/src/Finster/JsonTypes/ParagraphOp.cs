using System.Collections.Generic;

namespace BelreVo.Utilities.Office.Finster.JsonTypes
{
    /// <summary>
    /// Paragraph settings to apply to the paragraphs that the target names.
    /// </summary>
    internal class ParagraphOp
    {
        public ParagraphTarget Target { get; set; }
        public ParagraphSettings Set { get; set; }
    }

    internal class ParagraphSettings
    {
        public BulletType Bullet { get; set; }
        public ParagraphHorizontalAlignment? HorizontalAlignment { get; set; }
        public int? IndentLevel { get; set; }
        public float? SpaceBefore { get; set; }
        public float? SpaceAfter { get; set; }
        public float? LineSpacing { get; set; }
        public ParagraphFontType Font { get; set; }
        public List<ParagraphRun> Runs { get; set; }
    }

    /// <summary>
    /// A stretch of a paragraph by zero-based start and length, with its font.
    /// </summary>
    internal class ParagraphRun
    {
        public int Start { get; set; }
        public int Length { get; set; }
        public ParagraphFontType Font { get; set; }
    }
}
