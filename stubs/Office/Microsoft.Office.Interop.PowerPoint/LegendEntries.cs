// Stands in for Office (PowerPoint): the entries of a chart's legend. The stand-in's shapes hold no charts, so nothing implements it.
using System.Collections;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.PowerPoint
{
    [ComImport, Guid("88628BD7-3366-4E87-944A-757B5DD9C2F0")]
    public interface LegendEntries : IEnumerable
    {
        int Count { get; }
        
        /// <summary>An item by its 1-based position.</summary>
        LegendEntry Item(object Index);
    }
}
