// Stands in for Office: the shadow of a shape or text, and the class behind it.
using System;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Core
{
    /// <summary>
    /// Office's ShadowFormat also has the IncrementOffsetX and IncrementOffsetY methods, which this
    /// interface lacks. The class's settings only hold values and draw nothing.
    /// </summary>
    [ComImport, Guid("E738D825-BD25-417F-BFC1-B83D43C0AE49"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    public interface ShadowFormat : _IMsoDispObj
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

    public class ShadowFormatClass : ShadowFormat
    {
        public ShadowFormatClass(Func<MsoThemeColorIndex, int?> theme = null) : this(new ColorFormatClass(0, theme))
        {
        }

        protected ShadowFormatClass(ColorFormat foreColor)
        {
            ForeColor = foreColor;
        }

        public ColorFormat ForeColor { get; }
        public MsoTriState Obscured { get; set; } = MsoTriState.msoFalse;
        public float OffsetX { get; set; }
        public float OffsetY { get; set; }
        public float Transparency { get; set; }
        public MsoShadowType Type { get; set; } = MsoShadowType.msoShadow21;
        public MsoTriState Visible { get; set; } = MsoTriState.msoFalse;
        public MsoShadowStyle Style { get; set; } = MsoShadowStyle.msoShadowStyleOuterShadow;
        public float Blur { get; set; }
        public float Size { get; set; } = 100;
        public MsoTriState RotateWithShape { get; set; } = MsoTriState.msoFalse;
    }
}
