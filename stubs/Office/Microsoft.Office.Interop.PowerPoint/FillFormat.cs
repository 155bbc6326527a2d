// Stands in for Office (PowerPoint): the fill of a shape, background or table, and the class behind it: Office's
// shared fill (office's FillFormatClass) with PowerPoint's colours.
using System;
using System.Runtime.InteropServices;
using Microsoft.Office.Core;

namespace Microsoft.Office.Interop.PowerPoint
{
    [ComImport, Guid("A3C57E19-4D2B-4B86-9F10-6E8A2D3C5B71")]
    public interface FillFormat
    {
        ColorFormat ForeColor { get; }
        ColorFormat BackColor { get; }
        MsoFillType Type { get; }
        MsoTriState Visible { get; set; }
        float Transparency { get; set; }
        MsoTriState RotateWithObject { get; set; }
        float GradientAngle { get; set; }
        MsoGradientColorType GradientColorType { get; }
        MsoGradientStyle GradientStyle { get; }
        int GradientVariant { get; }
        GradientStops GradientStops { get; }
        MsoPatternType Pattern { get; }
        MsoTextureType TextureType { get; }
        string TextureName { get; }
        MsoTextureAlignment TextureAlignment { get; set; }
        float TextureHorizontalScale { get; set; }
        float TextureVerticalScale { get; set; }
        float TextureOffsetX { get; set; }
        float TextureOffsetY { get; set; }
        MsoTriState TextureTile { get; set; }

        /// <summary>Makes the fill a visible solid fill of its fore colour.</summary>
        void Solid();
    }

    public class FillFormatClass : Microsoft.Office.Core.FillFormatClass, FillFormat
    {
        /// <summary>A solid fill of the fore colour rgb; theme gives the RGB of theme colours.</summary>
        public FillFormatClass(int rgb, Func<MsoThemeColorIndex, int?> theme)
            : base(new ColorFormatClass(rgb, theme), new ColorFormatClass(0xFFFFFF, theme))
        {
        }

        public new ColorFormat ForeColor => (ColorFormat)base.ForeColor;
        public new ColorFormat BackColor => (ColorFormat)base.BackColor;
    }
}
