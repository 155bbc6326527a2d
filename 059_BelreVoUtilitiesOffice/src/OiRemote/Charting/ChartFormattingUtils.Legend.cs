/*
 * Applies a ChartLegendInfo to a chart object reached through dynamic dispatch. Legend visibility
 * is set first, and only if the chart then reports a legend are its position, layout flag, font
 * and per-entry fonts set. Settings are reported to the caller's applied list under dotted paths
 * built by Path, while unreachable legend entries go to the warnings list. Both lists may be null.
 */
using System;
using System.Collections.Generic;
using System.Text.RegularExpressions;
using BelreVo.Utilities.Office.OiRemote.Excel.Models;

namespace BelreVo.Utilities.Office.OiRemote.Charting
{
    /// <summary>
    /// Shared helper for applying chart formatting (legend, title, axes) to Excel and PowerPoint
    /// charts. Both apps expose the same XlChartType / XlAxisType / XlCategoryType /
    /// XlTickLabelPosition enum constants. Usage of objects is dynamic because their
    /// property APIs differ but usage remains the same.
    /// </summary>
    internal static partial class ChartFormattingUtils
    {
        // Accept '#RRGGBB' or 'RRGGBB' (case-insensitive) or null/empty (clear).
        private static readonly Regex HexColorPattern = new Regex(
            @"^#?[0-9A-Fa-f]{6}$",
            RegexOptions.Compiled,
            TimeSpan.FromMilliseconds(100));

        internal static void ApplyLegend(
            dynamic chart,
            ChartLegendInfo info,
            OfficeAppContext context,
            string prefix = null,
            List<string> applied = null,
            List<string> warnings = null)
        {
            // A null info leaves the chart untouched.
            if (info is null)
            {
                return;
            }

            if (info.HasLegend.HasValue)
            {
                if (info.HasLegend.Value)
                {
                    TrySet<bool>(v => chart.HasLegend = v, info.HasLegend, applied, Path(prefix, "hasLegend"));
                }
                else
                {
                    // Turning the legend off goes through reflection and then deletes the legend
                    // object. A failed delete is swallowed, and hasLegend is reported as applied
                    // either way.
                    TrySetBoolPropertyViaReflection(chart, "HasLegend", false);

                    // `chart.Legend.Delete()` is significant for PPT charts
                    try { dynamic legend0 = chart.Legend; legend0.Delete(); } catch { /* ignore */ }

                    applied?.Add(Path(prefix, "hasLegend"));
                }
            }

            // This reads the chart itself rather than info, so an existing legend is still
            // formatted when HasLegend was left unspecified.
            if (!chart.HasLegend)
            {
                // No legend exists; legend-level properties are unreachable.
                return;
            }

            dynamic legend = chart.Legend;

            // The position is handled with both interop enum types, passing the PowerPoint right
            // position and the app context along with the requested value.
            TrySetPiaEnum<Microsoft.Office.Interop.Excel.XlLegendPosition, Microsoft.Office.Interop.PowerPoint.XlLegendPosition>(
                v => legend.Position = v,
                info.Position,
                Microsoft.Office.Interop.PowerPoint.XlLegendPosition.xlLegendPositionRight,
                context,
                applied,
                Path(prefix, "position"));

            TrySet<bool>(v => legend.IncludeInLayout = v, info.IncludeInLayout, applied, Path(prefix, "includeInLayout"));

            ApplyFont(legend.Font, info.Font, Path(prefix, "font"), applied);

            if (info.LegendEntries != null)
            {
                foreach (var entry in info.LegendEntries)
                {
                    if (entry.Font != null)
                    {
                        try
                        {
                            // Indexes in info are zero-based while LegendEntries is one-based, so
                            // index 0 reads entry 1. A failure is caught for each entry
                            // separately, so later entries are still applied.
                            dynamic legendEntry = legend.LegendEntries(entry.Index + 1);
                            ApplyFont(legendEntry.Font, entry.Font, Path(prefix, $"legendEntries[{entry.Index}].font"), applied);
                        }
                        catch (Exception)
                        {
                            warnings?.Add($"Legend entry at index {entry.Index} not found.");
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Example: prefix "legend" and field "font" give "legend.font", while a null or empty
        /// prefix gives just "font".
        /// </summary>
        private static string Path(string prefix, string field) =>
            string.IsNullOrEmpty(prefix) ? field : prefix + "." + field;
    }
}
