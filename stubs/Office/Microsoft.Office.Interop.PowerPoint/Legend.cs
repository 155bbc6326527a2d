// Stands in for Office (PowerPoint): the legend of a chart. The stand-in's shapes hold no charts, so nothing implements it.
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.PowerPoint
{
    [ComImport, Guid("4A46BD29-13D2-49B1-B3EB-8976E41B0881")]
    public interface Legend
    {
        bool IncludeInLayout { get; set; }
        object LegendEntries(object Index = null);
        XlLegendPosition Position { get; set; }

        /// <summary>Position and size in points, within the chart area.</summary>
        double Left { get; set; }
        double Top { get; set; }
        double Width { get; }
        double Height { get; }
    }
}
