// Stands in for Office: the glow of a shape or text, and the class behind it; a new one has no radius.
using System;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Core
{
    [ComImport, Guid("45A3B3F8-B7A1-456E-B231-6A14315005B2"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    public interface GlowFormat : _IMsoDispObj
    {
        float Radius { get; set; }
        ColorFormat Color { get; }
        float Transparency { get; set; }
    }

    public class GlowFormatClass : GlowFormat
    {
        public GlowFormatClass(Func<MsoThemeColorIndex, int?> theme = null)
        {
            Color = new ColorFormatClass(0, theme);
        }

        public float Radius { get; set; }
        public ColorFormat Color { get; }
        public float Transparency { get; set; }
    }
}
