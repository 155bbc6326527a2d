// Stands in for Office: the glow of a shape or text, and the class behind it; a new one has no radius.
using System;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Core
{
    [ComImport, Guid("000C03BD-0000-0000-C000-000000000046"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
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
