// Stands in for Office (PowerPoint): the shadow of a shape or table, and the class behind it: Office's shared
// shadow (office's ShadowFormatClass) with a PowerPoint colour; a new one is hidden.
using System;
using System.Runtime.InteropServices;
using Microsoft.Office.Core;

namespace Microsoft.Office.Interop.PowerPoint
{
    [ComImport, Guid("E2A84C6F-1B39-4D75-8C0E-9F3B6A1D4E27")]
    public interface ShadowFormat
    {
        ColorFormat ForeColor { get; }
        MsoTriState Obscured { get; set; }
        float OffsetX { get; set; }
        float OffsetY { get; set; }
        float Transparency { get; set; }
        MsoShadowType Type { get; set; }
        MsoTriState Visible { get; set; }
        MsoShadowStyle Style { get; set; }
        float Blur { get; set; }
        float Size { get; set; }
        MsoTriState RotateWithShape { get; set; }
    }

    public class ShadowFormatClass : Microsoft.Office.Core.ShadowFormatClass, ShadowFormat
    {
        public ShadowFormatClass(Func<MsoThemeColorIndex, int?> theme) : base(new ColorFormatClass(0, theme))
        {
        }

        public new ColorFormat ForeColor => (ColorFormat)base.ForeColor;
    }
}
