/*
 * Line styling: fore and back colors, transparency, weight, style, dash, pattern and visibility,
 * with separate arrowhead style, length and width for each end.
 */
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;

namespace BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;

public class LineFormat
{
    public ColorFormat ForeColor { get; set; }

    public ColorFormat BackColor { get; set; }

    public float? Transparency { get; set; }

    public float? Weight { get; set; }

    public LineStyleType? Style { get; set; }

    public LineDashStyleType? DashStyle { get; set; }

    /// <summary>
    /// Begin and End fields come in matched pairs so each end of a line can carry a different
    /// arrowhead.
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
