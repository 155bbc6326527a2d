// Stands in for Office (PowerPoint): the title of a chart's axis. The stand-in's shapes hold no charts, so nothing implements it.
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.PowerPoint
{
    [ComImport, Guid("17610E82-F97E-440E-8E17-3137F52D892F")]
    public interface AxisTitle
    {
        string Text { get; set; }
    }
}
