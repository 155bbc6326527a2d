using System.Collections.Generic;
using BelreVo.Utilities.Office.OiRemote.Excel.Models;

namespace BelreVo.Utilities.Office.OiRemote.Charting
{
    using Excel = Microsoft.Office.Interop.Excel;
    using PowerPoint = Microsoft.Office.Interop.PowerPoint;
    /// <summary>
    /// Shared formatting utilities for Excel and PowerPoint charts:
    /// fill/line/chart scalar application.
    /// </summary>
    internal static partial class ChartFormattingUtils
    {
        /// <summary>
        /// Apply the shared <see cref="PlotAreaInfo"/> fields (fill, line,
        /// inside corners/size) to a chart's PlotArea. The underlying
        /// <c>chart.PlotArea</c> COM access may itself throw.
        /// </summary>
        internal static void ApplyPlotArea(
            dynamic chart, PlotAreaInfo info,
            string prefix = null, List<string> applied = null)
        {
            // A null info leaves the plot area untouched and adds nothing to the applied list.
            if (info == null) return;
            // All writes go to this one PlotArea object, so fill, line and the four inner bounds
            // land on the same plot.
            dynamic plot = chart.PlotArea;
            ApplyFill(plot.Format.Fill, info.Fill, Path(prefix, "fill"), applied);
            ApplyLine(plot.Format.Line, info.Line, Path(prefix, "line"), applied);
            // Inside bounds are set left, top, width, height in that order; each TrySet records
            // its path under the prefix only for settings it applied.
            TrySet(v => plot.InsideLeft = v, info.InsideLeft, applied, Path(prefix, "insideLeft"));
            TrySet(v => plot.InsideTop = v, info.InsideTop, applied, Path(prefix, "insideTop"));
            TrySet(v => plot.InsideWidth = v, info.InsideWidth, applied, Path(prefix, "insideWidth"));
            TrySet(v => plot.InsideHeight = v, info.InsideHeight, applied, Path(prefix, "insideHeight"));
        }

        /// <summary>
        /// Apply the create/update scalar subset shared by Excel + PowerPoint
        /// (ChartType/Style/ColorIndex, PlotBy, DisplayBlanksAs, HasDataTable).
        /// ChartType is skipped on <paramref name="isCreate"/> and when it is unset.
        /// </summary>
        internal static void ApplyChartScalars(
            dynamic chart, ChartInfo info, OfficeAppContext context,
            bool isCreate = false, string prefix = null, List<string> applied = null)
        {
            // A null info writes no chart scalars and records nothing.
            if (info == null) return;
            // Outside a create call, a ChartType of 0 counts as unset and is skipped, so a zero
            // value never overwrites the existing chart type.
            if (!isCreate && (int)info.ChartType != 0)
                TrySet(v => chart.ChartType = v,
                    (int?)(int)info.ChartType, applied, Path(prefix, "chartType"));
            TrySet(v => chart.ChartStyle = v,
                info.ChartStyle, applied, Path(prefix, "chartStyle"));
            TrySet(v => chart.ChartColor = v,
                info.ChartColorIndex, applied, Path(prefix, "chartColorIndex"));
            // The enum fallback given is a PowerPoint value; the context decides whether the Excel
            // or the PowerPoint enum type is written.
            TrySetPiaEnum<Excel.XlRowCol, PowerPoint.XlRowCol>(v => chart.PlotBy = v, info.PlotBy,
                PowerPoint.XlRowCol.xlColumns, context, applied, Path(prefix, "plotBy"));
            TrySetPiaEnum<Excel.XlDisplayBlanksAs, PowerPoint.XlDisplayBlanksAs>(v => chart.DisplayBlanksAs = v, info.DisplayBlanksAs,
                PowerPoint.XlDisplayBlanksAs.xlInterpolated, context, applied, Path(prefix, "displayBlanksAs"));
            TrySet(v => chart.HasDataTable = v,
                info.HasDataTable, applied, Path(prefix, "hasDataTable"));
        }
    }
}
