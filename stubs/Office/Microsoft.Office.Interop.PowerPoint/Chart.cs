// Stands in for Office (PowerPoint): a chart on a slide. The stand-in's shapes hold no charts, so nothing implements it.
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.PowerPoint
{
    [ComImport, Guid("7E1B95A7-4343-4E56-85A5-9CAC29499ED7")]
    public interface Chart
    {
        object Axes(object Type, XlAxisGroup AxisGroup = XlAxisGroup.xlPrimary);
        XlBarShape BarShape { get; set; }
        ChartArea ChartArea { get; }
        object ChartGroups(object Index = null);
        object ChartStyle { get; set; }
        ChartTitle ChartTitle { get; }
        Microsoft.Office.Core.XlChartType ChartType { get; set; }
        XlDisplayBlanksAs DisplayBlanksAs { get; set; }
        int Elevation { get; set; }
        bool HasDataTable { get; set; }
        bool HasLegend { get; set; }
        bool HasTitle { get; set; }
        Legend Legend { get; }
        int Perspective { get; set; }
        PlotArea PlotArea { get; }
        XlRowCol PlotBy { get; }
        object Rotation { get; set; }
        bool ShowDataLabelsOverMaximum { get; set; }

        /// <summary>One series (by 1-based index or name), or all of them.</summary>
        object SeriesCollection(object Index = null);
    }
}
