// Stands in for Office (PowerPoint): the area of a chart. The stand-in's shapes hold no charts, so nothing implements it.
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.PowerPoint
{
    [ComImport, Guid("0AACF398-DE00-4278-B21E-DC23BD4A7077")]
    public interface ChartArea
    {
        double Left { get; set; }
        double Top { get; set; }
        double Width { get; set; }
        double Height { get; set; }
    }
}
