// Stands in for Office (PowerPoint): the running slide shows and their windows and views. The stand-in runs none, so
// nothing implements a slide show's window or view.
using System.Collections;
using System.Runtime.InteropServices;
using Microsoft.Office.Core;

namespace Microsoft.Office.Interop.PowerPoint
{
    [ComImport, Guid("0B6C9D41-58E2-4A7F-B3D0-E6F12A84C975")]
    public interface SlideShowWindow
    {
        Presentation Presentation { get; }
        MsoTriState Active { get; }
        float Left { get; set; }
        float Top { get; set; }
        float Width { get; set; }
        float Height { get; set; }
        MsoTriState IsFullScreen { get; }
        SlideShowView View { get; }
    }

    [ComImport, Guid("7E2A4F86-C1B9-4D03-9A5E-2B8D6F0C1E47")]
    public interface SlideShowWindows : IEnumerable
    {
        int Count { get; }
    }

    public class SlideShowWindowsClass : SlideShowWindows
    {
        public int Count => 0;

        public IEnumerator GetEnumerator() => new SlideShowWindow[0].GetEnumerator();
    }
}
