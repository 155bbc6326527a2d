/*
 * Copies data label settings from a ChartDataLabelsInfo onto a late-bound Office label object,
 * passing each value with a path built from the caller's prefix and the shared applied list. The
 * per-point method reuses the chart-level method and then adds custom label text.
 */
using System.Collections.Generic;
using BelreVo.Utilities.Office.OiRemote.Excel.Models;

namespace BelreVo.Utilities.Office.OiRemote.Charting
{
    using Excel = Microsoft.Office.Interop.Excel;
    using PowerPoint = Microsoft.Office.Interop.PowerPoint;
    internal static partial class ChartFormattingUtils
    {
        /// <summary>
        /// Applies chart-level data label formatting (showValue, number format, position, etc.).
        /// </summary>
        internal static void ApplyDataLabel(dynamic label, ChartDataLabelsInfo info,
            OfficeAppContext context,
            string prefix = null, List<string> applied = null,
            List<string> warnings = null)
        {
            // A null info leaves the label untouched and adds nothing to applied.
            if (info == null) return;
            // Each flag goes through TrySet with a path under prefix, so entries such as showValue
            // are recorded relative to the label being formatted.
            TrySet<bool>(v => label.ShowValue = v, info.ShowValue, applied, Path(prefix, "showValue"));
            TrySet<bool>(v => label.ShowCategoryName = v, info.ShowCategoryName, applied, Path(prefix, "showCategoryName"));
            TrySet<bool>(v => label.ShowSeriesName = v, info.ShowSeriesName, applied, Path(prefix, "showSeriesName"));
            TrySet<bool>(v => label.ShowBubbleSize = v, info.ShowBubbleSize, applied, Path(prefix, "showBubbleSize"));
            TrySet<bool>(v => label.ShowPercentage = v, info.ShowPercentage, applied, Path(prefix, "showPercentage"));
            TrySet<bool>(v => label.ShowLegendKey = v, info.ShowLegendKey, applied, Path(prefix, "showLegendKey"));
            // Position is handled by TrySetPiaEnum with both the Excel and PowerPoint position
            // enums, the app context, and PowerPoint's best-fit value as an extra argument.
            TrySetPiaEnum<Excel.XlDataLabelPosition, PowerPoint.XlDataLabelPosition>(v => label.Position = v, info.Position, PowerPoint.XlDataLabelPosition.xlLabelPositionBestFit, context, applied, Path(prefix, "position"));
            TrySet<string>(v => label.NumberFormat = v, info.NumberFormat, applied, Path(prefix, "numberFormat"));
            TrySet<string>(v => label.Separator = v, info.Separator, applied, Path(prefix, "separator"));
            // Font, fill and border are delegated to the shared helpers through label.Font and
            // label.Format, each under its own sub-path of prefix.
            ApplyFont(label.Font, info.Font, Path(prefix, "font"), applied);
            ApplyFill(label.Format.Fill, info.Fill, Path(prefix, "fill"), applied);
            ApplyLine(label.Format.Line, info.Border, Path(prefix, "border"), applied);
        }

        /// <summary>
        /// Applies per-point data label overrides.
        /// </summary>
        internal static void ApplyPointDataLabel(dynamic label, ChartDataLabelsInfo info,
            OfficeAppContext context,
            string prefix = null, List<string> applied = null,
            List<string> warnings = null)
        {
            if (info == null) return;
            ApplyDataLabel(label, info, context, prefix, applied, warnings);
            // Text is set only after all shared settings, including the Show flags, have been
            // applied.
            TrySet<string>(v => label.Text = v, info.Text, applied, Path(prefix, "text"));
        }
    }
}
