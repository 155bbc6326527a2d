// Stands in for Office (PowerPoint): the groups of a chart's series. The stand-in's shapes hold no charts, so nothing implements it.
using System.Collections;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.PowerPoint
{
    [ComImport, Guid("EC6B9198-457E-4710-AA2C-E8AC093A0648")]
    public interface ChartGroups : IEnumerable
    {
        int Count { get; }
        
        /// <summary>An item by its 1-based position.</summary>
        ChartGroup Item(object Index);
    }
}
