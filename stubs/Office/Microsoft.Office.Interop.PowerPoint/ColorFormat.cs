// Stands in for Office (PowerPoint): a colour of a fill, line, shadow or font, and the class behind it: Office's
// shared colour (office's ColorFormatClass) under PowerPoint's interface.
using System;
using System.Runtime.InteropServices;
using Microsoft.Office.Core;

namespace Microsoft.Office.Interop.PowerPoint
{
    [ComImport, Guid("6D1E4B7A-93C2-4F58-A0E6-2B8D5C1F7E94")]
    public interface ColorFormat
    {
        /// <summary>The colour as an OLE value: red + 256 * green + 65536 * blue.</summary>
        int RGB { get; set; }

        MsoColorType Type { get; }
        MsoThemeColorIndex ObjectThemeColor { get; set; }
        float TintAndShade { get; set; }
        float Brightness { get; set; }
    }

    public class ColorFormatClass : Microsoft.Office.Core.ColorFormatClass, ColorFormat
    {
        public ColorFormatClass(int rgb = 0, Func<MsoThemeColorIndex, int?> theme = null) : base(rgb, theme)
        {
        }
    }

    /// <summary>The colour of a range of text, under PowerPoint's interface.</summary>
    public class TextColorFormatClass : TextColorClass, ColorFormat
    {
        public TextColorFormatClass(TextColorClass color) : base(color)
        {
        }
    }
}
