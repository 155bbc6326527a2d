/*
 * Applies stored chart-group settings to a late-bound chart object, and walks lists of axis and
 * group descriptions onto it. Each ChartGroupInfo is matched to a chart group by its position,
 * then its properties are written one at a time through the shared TrySet and TrySetPiaEnum
 * helpers. Callers may pass applied and warnings lists, which gather labels for handled groups and
 * messages for groups that could not be found; both lists are optional and skipped when null.
 */
using System;
using System.Collections.Generic;

using BelreVo.Utilities.Office.OiRemote.Excel.Models;

using PPT    = Microsoft.Office.Interop.PowerPoint;

namespace BelreVo.Utilities.Office.OiRemote.Charting
{
    using Excel  = Microsoft.Office.Interop.Excel;

    internal static partial class ChartFormattingUtils
    {
        // ----------------------------------------
        // Chart group formatting
        // ----------------------------------------
        internal static void ApplyChartGroup(
            dynamic chart,
            ChartGroupInfo info,
            OfficeAppContext context,
            List<string> applied = null,
            List<string> warnings = null)
        {
            if (info == null) return;

            dynamic group;
            try
            {
                // Index is zero-based, but this lookup is one-based: an Index of 0 asks for
                // ChartGroups(1), while messages and labels still show 0.
                group = chart.ChartGroups(info.Index + 1);
            }
            catch (Exception)
            {
                // Any exception from the lookup ends this group with a warning and no applied
                // entry, before any property is written.
                warnings?.Add($"ChartGroup at index {info.Index} not found.");
                return;
            }

            TrySet<int>(v => group.GapWidth = v,     info.GapWidth,     null, null, null);
            TrySet<int>(v => group.Overlap = v,      info.Overlap,      null, null, null);
            TrySet<bool>(v => group.VaryByCategories = v, info.VaryByCategories, null, null, null);

            TrySet<int>(v => group.FirstSliceAngle = v, info.FirstSliceAngle, null, null, null);
            TrySet<int>(v => group.DoughnutHoleSize = v, info.DoughnutHoleSize, null, null, null);

            // Enum settings hand the helper both the Excel and PowerPoint interop enum types, the
            // context and a PowerPoint enum member, rather than a single enum type.
            TrySetPiaEnum<
                Excel.XlChartSplitType,
                PPT.XlChartSplitType>(
                v => group.SplitType = v,
                info.SplitType,
                PPT.XlChartSplitType.xlSplitByPosition,
                context,
                null,
                null,
                null);

            TrySet<double>(v => group.SplitValue = v, info.SplitValue, null, null, null);
            TrySet<int>(v => group.SecondPlotSize = v, info.SecondPlotSize, null, null, null);

            TrySet<int>(v => group.BubbleScale = v, info.BubbleScale, null, null, null);
            TrySet<bool>(v => group.ShowNegativeBubbles = v, info.ShowNegativeBubbles, null, null, null);

            TrySetPiaEnum<
                Excel.XlSizeRepresents,
                PPT.XlSizeRepresents>(
                v => group.SizeRepresents = v,
                info.SizeRepresents,
                PPT.XlSizeRepresents.xlSizeIsArea,
                context,
                null,
                null,
                null);

            TrySet<bool>(v => group.HasSeriesLines = v, info.HasSeriesLines, null, null, null);
            TrySet<bool>(v => group.HasDropLines = v, info.HasDropLines, null, null, null);
            TrySet<bool>(v => group.HasHiLoLines = v, info.HasHiLoLines, null, null, null);
            TrySet<bool>(v => group.HasUpDownBars = v, info.HasUpDownBars, null, null, null);

            TrySetPiaEnum<
                Excel.XlAxisGroup,
                PPT.XlAxisGroup>(
                v => group.AxisGroup = v,
                info.AxisGroup,
                PPT.XlAxisGroup.xlPrimary,
                context,
                null,
                null,
                null);

            // Reached only when the lookup succeeded; the label uses the zero-based Index, so the
            // first group is recorded as chartGroups[0].
            applied?.Add($"chartGroups[{info.Index}]");
        }

        internal static void ApplyChartAxes(
        dynamic chart,
        List<ChartAxisInfo> axes,
        OfficeAppContext context,
        List<string> applied = null,
        List<string> warnings = null)
        {
            // A null list means there is nothing to apply.
            if (axes == null) return;

            foreach (var a in axes)
            {
                // Each axis goes to ApplyAxis with the same context and the same applied and
                // warnings lists.
                ApplyAxis(chart, a, context, applied, warnings);
            }
        }

        internal static void ApplyChartGroups(
            dynamic chart,
            List<ChartGroupInfo> groups,
            OfficeAppContext context,
            List<string> applied = null,
            List<string> warnings = null)
        {
            // A null list means there is nothing to apply.
            if (groups == null) return;

            foreach (var g in groups)
            {
                // A group that cannot be found only adds a warning, so the loop still goes on to
                // the groups after it.
                ApplyChartGroup(chart, g, context, applied, warnings);
            }
        }
    }
}
