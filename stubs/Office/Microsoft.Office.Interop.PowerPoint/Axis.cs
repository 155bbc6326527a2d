// Stands in for Office (PowerPoint): an axis of a chart. The stand-in's shapes hold no charts, so nothing implements it.
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.PowerPoint
{
    [ComImport, Guid("9245C835-2F8A-4B5F-AA2F-63D8D6E8A02A")]
    public interface Axis
    {
        XlAxisGroup AxisGroup { get; }
        AxisTitle AxisTitle { get; }
        XlCategoryType CategoryType { get; set; }
        bool HasTitle { get; set; }
        double MaximumScale { get; set; }
        double MinimumScale { get; set; }
        bool ReversePlotOrder { get; set; }
        XlScaleType ScaleType { get; set; }
        XlAxisType Type { get; }

        /// <summary>Position and size in points, within the chart area.</summary>
        double Left { get; }
        double Top { get; }
        double Width { get; }
        double Height { get; }
    }
}
