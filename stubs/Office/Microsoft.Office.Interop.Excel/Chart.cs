// Stands in for Office (Excel): a chart, embedded or on its own sheet. The stand-in makes no charts.
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Excel
{
    [ComImport, Guid("1D66D3C4-4A8D-4D92-89C3-BDF11E43F7B9")]
    public interface Chart : _Chart
    {
        string Name { get; set; }

        /// <summary>Writes a picture of the chart to a file.</summary>
        bool Export(string Filename, [Optional] object FilterName, [Optional] object Interactive);

        int Index { get; }
        XlChartType ChartType { get; set; }
        bool HasTitle { get; set; }
        dynamic ChartTitle { get; }
        bool HasLegend { get; set; }
        dynamic Legend { get; }
        bool PlotVisibleOnly { get; set; }
        bool ProtectContents { get; }
        dynamic Visible { get; set; }
        bool ShowAllFieldButtons { get; set; }
        bool ShowAxisFieldButtons { get; set; }
        bool ShowLegendFieldButtons { get; set; }
        bool ShowReportFilterFieldButtons { get; set; }
        bool ShowValueFieldButtons { get; set; }

        PageSetup PageSetup { get; }

        /// <summary>The chart's sheet's workbook, or the ChartObject that holds it on a worksheet.</summary>
        dynamic Parent { get; }

        /// <summary>The chart's area (its Border).</summary>
        dynamic ChartArea { get; }

        /// <summary>The area the series are drawn in (its Inside Left, Top, Width and Height).</summary>
        dynamic PlotArea { get; }

        void Activate();

        /// <summary>The drawing objects on the chart.</summary>
        Shapes Shapes { get; }

        /// <summary>An axis (an Axis) by its type and group, or the axes.</summary>
        dynamic Axes([Optional] object Type, XlAxisGroup AxisGroup = XlAxisGroup.xlPrimary);
    }

    /// <summary>The chart's own members, which Chart extends.</summary>
    [ComImport, Guid("E5A03696-C382-4F71-94DB-397C6B768A66")]
    public interface _Chart
    {
        /// <summary>The chart's series (a SeriesCollection), or one by its 1-based index.</summary>
        dynamic SeriesCollection([Optional] object Index);
    }
}
