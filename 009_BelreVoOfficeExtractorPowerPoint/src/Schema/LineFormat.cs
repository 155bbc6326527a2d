/*
 * Line or border settings: fore and back colors, transparency, weight, style and dash, pattern,
 * inset pen and visibility, plus arrowhead style, length and width for each end.
 */
namespace BelreVo.OfficeExtractor.PowerPoint.Core.Schema
{
    using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;

    public class LineFormat
    {
        public ColorFormat ForeColor { get; set; }
        public ColorFormat BackColor { get; set; }
        public float? Transparency { get; set; }
        public float? Weight { get; set; }
        public LineStyleType? Style { get; set; }
        public LineDashStyleType? DashStyle { get; set; }
        /// <summary>
        /// Arrowhead settings come in Begin/End pairs; each end is independent, so setting one
        /// leaves the other null.
        /// </summary>
        public LineArrowheadStyle? BeginArrowheadStyle { get; set; }
        public LineArrowheadStyle? EndArrowheadStyle { get; set; }
        public LineArrowheadLength? BeginArrowheadLength { get; set; }
        public LineArrowheadLength? EndArrowheadLength { get; set; }
        public LineArrowheadWidth? BeginArrowheadWidth { get; set; }
        public LineArrowheadWidth? EndArrowheadWidth { get; set; }
        public PatternType? Pattern { get; set; }
        public bool? InsetPen { get; set; }
        public bool? Visible { get; set; }
    }
}
