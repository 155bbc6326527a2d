/*
 * Copies chart-area settings from a ChartAreaInfo onto a late-bound chart's ChartArea, passing
 * fill, line, font, rounded corners and shadow to shared helpers together with a path built from
 * the prefix and the applied list.
 */
using System.Collections.Generic;
using BelreVo.Utilities.Office.OiRemote.Excel.Models;

namespace BelreVo.Utilities.Office.OiRemote.Charting
{
    internal static partial class ChartFormattingUtils
    {
        internal static void ApplyChartArea(dynamic chart, ChartAreaInfo info, string prefix = null, List<string> applied = null)
        {
            // A null info returns at once and leaves the chart unchanged.
            if (info == null) { return; }
            var area = chart.ChartArea;
            // Each step gets its own path from Path, so the helpers can tell the settings apart.
            ApplyFill(area.Format.Fill, info.Fill, Path(prefix, "fill"), applied);
            ApplyLine(area.Format.Line, info.Line, Path(prefix, "line"), applied);
            ApplyFont(area.Font, info.Font, Path(prefix, "font"), applied);
            TrySet(v => { area.RoundedCorners = v; }, info.RoundedCorners, applied, Path(prefix, "roundedCorners"));
            TrySet(v => { area.Shadow = v; }, info.Shadow, applied, Path(prefix, "shadow"));
        }
    }
}
