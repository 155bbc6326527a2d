// Stands in for Office: a stop of a gradient fill, and the class behind it.
using System.Runtime.InteropServices;

namespace Microsoft.Office.Core
{
    [ComImport, Guid("DB1177C2-6C1E-4DB6-A2CD-D9C613761679"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    public interface GradientStop : _IMsoDispObj
    {
        ColorFormat Color { get; }
        float Position { get; set; }
        float Transparency { get; set; }
    }

    public class GradientStopClass : GradientStop
    {
        public ColorFormat Color { get; } = new ColorFormatClass();
        public float Position { get; set; }
        public float Transparency { get; set; }
    }
}
