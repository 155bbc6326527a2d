/*
 * Applies a ChartTitleInfo to a late-bound chart object. It first turns the title on or off, then,
 * only if the chart reports a title, writes the text, layout inclusion, position and font. Each
 * property that is set is recorded in applied under a path built from prefix, and a font failure
 * becomes a warning.
 */
namespace BelreVo.Utilities.Office.OiRemote.Charting
{
    /// <summary>
    /// Shared formatting helpers used by both Excel and PowerPoint handlers.
    /// Wraps COM property writes in try/catch so unsupported chart types or
    /// unsupported values become warnings instead of failures.
    /// </summary>
    internal static partial class ChartFormattingUtils
    {
        internal static void ApplyTitle(
            dynamic chart,
            Excel.Models.ChartTitleInfo info,
            ChartFormattingUtils.OfficeAppContext context,
            string prefix = null,
            System.Collections.Generic.List<string> applied = null,
            System.Collections.Generic.List<string> warnings = null)
        {
            // A null info leaves the chart untouched.
            if (info == null) return;

            if (info.HasTitle.HasValue)
            {
                if (info.HasTitle.Value)
                    TrySet((bool v) => chart.HasTitle = v, info.HasTitle, applied, Path(prefix, "hasTitle"));
                else
                {
                    // Turning the title off also deletes the ChartTitle object and ignores any
                    // error from the delete, so "hasTitle" is recorded as applied even if the
                    // delete fails.
                    TrySetBoolPropertyViaReflection(chart, "HasTitle", false);
                    try { chart.ChartTitle.Delete(); } catch (System.Exception) { }
                    applied?.Add(Path(prefix, "hasTitle"));
                }
            }

            // This reads the chart's live state, so when HasTitle is unspecified, an existing
            // title still receives the remaining properties.
            if (!chart.HasTitle) return;

            dynamic title = chart.ChartTitle;
            TrySet((string v) => title.Text = v, info.Text, applied, Path(prefix, "text"));
            TrySet((bool v) => title.IncludeInLayout = v, info.IncludeInLayout, applied, Path(prefix, "includeInLayout"));
            TrySetPiaEnum<Microsoft.Office.Interop.Excel.XlChartElementPosition, Microsoft.Office.Interop.PowerPoint.XlChartElementPosition>(
                (object v) => title.Position = v,
                info.Position,
                Microsoft.Office.Interop.PowerPoint.XlChartElementPosition.xlChartElementPositionAutomatic,
                context,
                applied,
                Path(prefix, "position"));

            // Reading title.Font sits inside the try, so an error there also becomes a warning
            // rather than stopping the caller.
            try { ApplyFont(title.Font, info.Font, Path(prefix, "font"), applied); }
            catch (System.Exception) { warnings?.Add(Path(prefix, "font") + ": font not supported for this chart type."); }
        }
    }
}
