// Stands in for Office (PowerPoint): the view of a running slide show. The stand-in runs no slide shows, so nothing implements it.
using System.Runtime.InteropServices;
using Microsoft.Office.Core;

namespace Microsoft.Office.Interop.PowerPoint
{
    [ComImport, Guid("3873FBEB-CF45-4036-A1C0-CB037CFE2D55")]
    public interface SlideShowView
    {
        int CurrentShowPosition { get; }
        MsoTriState MediaControlsVisible { get; }
        Slide Slide { get; }
        string SlideShowName { get; }
        PpSlideShowState State { get; set; }
        int Zoom { get; }
    }
}
