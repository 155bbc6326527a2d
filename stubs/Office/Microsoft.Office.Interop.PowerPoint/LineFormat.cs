// Stands in for Office (PowerPoint): the outline of a shape or a border of a table cell, and the class behind it.
using System;
using System.Runtime.InteropServices;
using Microsoft.Office.Core;

namespace Microsoft.Office.Interop.PowerPoint
{
    [ComImport, Guid("5F9B2D3E-7A16-4C48-B5E1-0D4C8A7F2B63")]
    public interface LineFormat
    {
        ColorFormat ForeColor { get; }
        ColorFormat BackColor { get; }
        MsoTriState Visible { get; set; }
        float Weight { get; set; }
        float Transparency { get; set; }
        MsoLineDashStyle DashStyle { get; set; }
        MsoLineStyle Style { get; set; }
        MsoPatternType Pattern { get; set; }
        MsoTriState InsetPen { get; set; }
        MsoArrowheadStyle BeginArrowheadStyle { get; set; }
        MsoArrowheadLength BeginArrowheadLength { get; set; }
        MsoArrowheadWidth BeginArrowheadWidth { get; set; }
        MsoArrowheadStyle EndArrowheadStyle { get; set; }
        MsoArrowheadLength EndArrowheadLength { get; set; }
        MsoArrowheadWidth EndArrowheadWidth { get; set; }
    }

    public class LineFormatClass : LineFormat
    {
        /// <summary>A line of the colour rgb and weight, visible or not.</summary>
        public LineFormatClass(int rgb, float weight, bool visible, Func<MsoThemeColorIndex, int?> theme)
        {
            ForeColor = new ColorFormatClass(rgb, theme);
            BackColor = new ColorFormatClass(0xFFFFFF, theme);
            Weight = weight;
            Visible = visible ? MsoTriState.msoTrue : MsoTriState.msoFalse;
        }

        public ColorFormat ForeColor { get; }
        public ColorFormat BackColor { get; }
        public MsoTriState Visible { get; set; }
        public float Weight { get; set; }
        public float Transparency { get; set; }
        public MsoLineDashStyle DashStyle { get; set; } = MsoLineDashStyle.msoLineSolid;
        public MsoLineStyle Style { get; set; } = MsoLineStyle.msoLineSingle;
        public MsoPatternType Pattern { get; set; } = MsoPatternType.msoPattern5Percent;
        public MsoTriState InsetPen { get; set; } = MsoTriState.msoFalse;
        public MsoArrowheadStyle BeginArrowheadStyle { get; set; } = MsoArrowheadStyle.msoArrowheadNone;
        public MsoArrowheadLength BeginArrowheadLength { get; set; } = MsoArrowheadLength.msoArrowheadLengthMedium;
        public MsoArrowheadWidth BeginArrowheadWidth { get; set; } = MsoArrowheadWidth.msoArrowheadWidthMedium;
        public MsoArrowheadStyle EndArrowheadStyle { get; set; } = MsoArrowheadStyle.msoArrowheadNone;
        public MsoArrowheadLength EndArrowheadLength { get; set; } = MsoArrowheadLength.msoArrowheadLengthMedium;
        public MsoArrowheadWidth EndArrowheadWidth { get; set; } = MsoArrowheadWidth.msoArrowheadWidthMedium;
    }
}
