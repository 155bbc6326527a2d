// Stands in for Office (PowerPoint): an entry of a chart's legend. The stand-in's shapes hold no charts, so nothing implements it.
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.PowerPoint
{
    [ComImport, Guid("925CBC04-E626-4261-A6D1-C8A98A1ACB48")]
    public interface LegendEntry
    {
        int Index { get; }
    }
}
