// Stands in for Office: the fill of a shape, a background or text, and the class behind it. A fill holds what it
// is set to; a new one is a visible solid fill of its fore colour.
using System;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Core
{
    /// <summary>
    /// Office's FillFormat also has methods such as Solid, OneColorGradient and Patterned, but this
    /// interface declares only properties. The class adds Solid alone. Its setters, such as the one
    /// on Type, let code set values that Office's read-only properties change only through those
    /// methods.
    /// </summary>
    [ComImport, Guid("267CC7EC-1F55-4D45-969F-8B674986C25A"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    public interface FillFormat : _IMsoDispObj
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
    }

    public class FillFormatClass : FillFormat
    {
        public FillFormatClass(ColorFormat foreColor, ColorFormat backColor = null)
        {
            ForeColor = foreColor;
            BackColor = backColor ?? new ColorFormatClass(0xFFFFFF);
        }

        public ColorFormat ForeColor { get; }
        public ColorFormat BackColor { get; }
        public MsoFillType Type { get; set; } = MsoFillType.msoFillSolid;
        public MsoTriState Visible { get; set; } = MsoTriState.msoTrue;
        public float Transparency { get; set; }
        public MsoTriState RotateWithObject { get; set; } = MsoTriState.msoTrue;
        public float GradientAngle { get; set; }
        public MsoGradientColorType GradientColorType { get; set; } = MsoGradientColorType.msoGradientOneColor;
        public MsoGradientStyle GradientStyle { get; set; } = MsoGradientStyle.msoGradientHorizontal;
        public int GradientVariant { get; set; } = 1;
        public GradientStops GradientStops { get; } = new GradientStopsClass();
        public MsoPatternType Pattern { get; set; } = MsoPatternType.msoPattern5Percent;
        public MsoTextureType TextureType { get; set; } = MsoTextureType.msoTexturePreset;
        public string TextureName { get; set; } = "";
        public MsoTextureAlignment TextureAlignment { get; set; } = MsoTextureAlignment.msoTextureTopLeft;
        public float TextureHorizontalScale { get; set; } = 1;
        public float TextureVerticalScale { get; set; } = 1;
        public float TextureOffsetX { get; set; }
        public float TextureOffsetY { get; set; }
        public MsoTriState TextureTile { get; set; } = MsoTriState.msoFalse;

        /// <summary>Makes the fill a visible solid fill of its fore colour.</summary>
        public void Solid()
        {
            Type = MsoFillType.msoFillSolid;
            Visible = MsoTriState.msoTrue;
        }
    }
}
