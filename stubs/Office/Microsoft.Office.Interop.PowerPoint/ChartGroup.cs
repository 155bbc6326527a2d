// Stands in for Office (PowerPoint): a group of a chart's series. The stand-in's shapes hold no charts, so nothing implements it.
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.PowerPoint
{
    [ComImport, Guid("52B7BC9D-CFB0-42F0-A688-B11172AF9BA2")]
    public interface ChartGroup
    {

    }
}
