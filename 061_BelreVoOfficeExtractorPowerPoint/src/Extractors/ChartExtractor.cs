/*
 * Converts a PowerPoint interop chart into the schema's Chart object, reading every COM property
 * through a ComSafeAccessor lambda and treating a null result as a missing value. Extract builds
 * the top-level object and fills its nested parts by calling the private helpers for title,
 * legend, axes, plot area, chart area and chart-group count. Each helper takes the same interop
 * chart and returns null when the part it reads is absent. Interop enum values are mapped to
 * schema enums through ChartEnumConverter. The class keeps no state, so the helpers have no
 * required call order.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema;
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Converters;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Helpers;
using Microsoft.VisualBasic;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Extractors
{
    static class ChartExtractor
    {
        /// <summary>
        /// A null chart gives null. Otherwise each field comes from its own accessor call or
        /// helper, so one field that reads as null leaves the others unaffected.
        /// </summary>
        internal static Chart Extract(Microsoft.Office.Interop.PowerPoint.Chart interopChart)
        {
            if (interopChart == null)
            {
                return null;
            }

            // ChartStyle and Rotation are cast to int? inside the lambda and read with TryGet, so
            // their results are already nullable. The other scalar properties go through
            // TryGetAsNullable. Enum-valued properties are passed to ConvertIfHasValue with the
            // matching ChartEnumConverter mapping.
            return new Chart
            {
                ChartType = ComSafeAccessor.TryGetAsNullable(() => interopChart.ChartType)
                    .ConvertIfHasValue(ChartEnumConverter.ConvertChartType),
                ChartStyle = ComSafeAccessor.TryGet(() => (int?)interopChart.ChartStyle),
                HasTitle = ComSafeAccessor.TryGetAsNullable(() => interopChart.HasTitle),
                Title = ExtractTitle(interopChart),
                HasLegend = ComSafeAccessor.TryGetAsNullable(() => interopChart.HasLegend),
                Legend = ExtractLegend(interopChart),
                HasDataTable = ComSafeAccessor.TryGetAsNullable(() => interopChart.HasDataTable),
                Axes = ExtractAxes(interopChart),
                PlotArea = ExtractPlotArea(interopChart),
                ChartArea = ExtractChartArea(interopChart),
                Elevation = ComSafeAccessor.TryGetAsNullable(() => interopChart.Elevation),
                Rotation = ComSafeAccessor.TryGet(() => (int?)interopChart.Rotation),
                Perspective = ComSafeAccessor.TryGetAsNullable(() => interopChart.Perspective),
                BarShape = ComSafeAccessor.TryGetAsNullable(() => interopChart.BarShape)
                    .ConvertIfHasValue(ChartEnumConverter.ConvertBarShape),
                PlotBy = ComSafeAccessor.TryGetAsNullable(() => interopChart.PlotBy)
                    .ConvertIfHasValue(ChartEnumConverter.ConvertPlotBy),
                DisplayBlanksAs = ComSafeAccessor.TryGetAsNullable(() => interopChart.DisplayBlanksAs)
                    .ConvertIfHasValue(ChartEnumConverter.ConvertDisplayBlanksAs),
                ShowDataLabelsOverMaximum = ComSafeAccessor.TryGetAsNullable(() => interopChart.ShowDataLabelsOverMaximum),
                ChartGroupCount = ExtractChartGroupCount(interopChart),
            };
        }

        /// <summary>
        /// The title object is requested only when HasTitle reads exactly true. False, or a
        /// HasTitle that could not be read, gives null without touching ChartTitle.
        /// </summary>
        private static ChartTitle ExtractTitle(Microsoft.Office.Interop.PowerPoint.Chart chart)
        {
            var hasTitle = ComSafeAccessor.TryGetAsNullable(() => chart.HasTitle);
            // The comparison with true covers both false and null, a failed read.
            if (hasTitle != true)
            {
                return null;
            }

            // A title that reads as null after HasTitle was true also gives null, rather than a
            // ChartTitle with no text.
            var title = ComSafeAccessor.TryGet(() => chart.ChartTitle);
            if (title == null)
            {
                return null;
            }

            return new ChartTitle
            {
                Text = ComSafeAccessor.TryGet(() => title.Text),
            };
        }

        /// <summary>
        /// This follows the same guard as ExtractTitle: the legend is read only when HasLegend is
        /// exactly true and the Legend object itself reads as non-null.
        /// </summary>
        private static ChartLegend ExtractLegend(Microsoft.Office.Interop.PowerPoint.Chart chart)
        {
            var hasLegend = ComSafeAccessor.TryGetAsNullable(() => chart.HasLegend);
            if (hasLegend != true)
            {
                return null;
            }

            var legend = ComSafeAccessor.TryGet(() => chart.Legend);
            if (legend == null)
            {
                return null;
            }

            return new ChartLegend
            {
                Position = ComSafeAccessor.TryGetAsNullable(() => legend.Position)
                    .ConvertIfHasValue(ChartEnumConverter.ConvertLegendPosition),
                IncludeInLayout = ComSafeAccessor.TryGetAsNullable(() => legend.IncludeInLayout),
                Entries = ExtractLegendEntries(legend),
            };
        }

        /// <summary>
        /// Entries are read by 1-based COM index from 1 to Count inclusive; for example, Count 3
        /// reads items 1, 2 and 3. The method returns null when the collection or its count cannot
        /// be read, or when the count is zero or negative.
        /// </summary>
        private static List<ChartLegendEntry> ExtractLegendEntries(Microsoft.Office.Interop.PowerPoint.Legend legend)
        {
            // System.Type.Missing leaves the optional index argument omitted, so LegendEntries
            // returns the collection, which is then cast to LegendEntries.
            var entries = ComSafeAccessor.TryGet(() => (Microsoft.Office.Interop.PowerPoint.LegendEntries)legend.LegendEntries(System.Type.Missing));
            if (entries == null)
            {
                return null;
            }

            var entryCount = ComSafeAccessor.TryGetAsNullable(() => entries.Count);
            if (!entryCount.HasValue || entryCount.Value <= 0)
            {
                return null;
            }

            var result = new List<ChartLegendEntry>();
            for (var i = 1; i <= entryCount.Value; i++)
            {
                // An entry that reads as null is skipped, so the list can be shorter than Count
                // and list positions need not match COM indexes. Each added entry keeps the Index
                // read from COM.
                var entry = ComSafeAccessor.TryGet(() => entries.Item(i));
                if (entry != null)
                {
                    result.Add(new ChartLegendEntry
                    {
                        Index = ComSafeAccessor.TryGetAsNullable(() => entry.Index),
                    });
                }
            }

            return result;
        }

        /// <summary>
        /// Five fixed combinations are probed in this order: primary category, primary value,
        /// primary series, secondary category and secondary value. Each probe that finds an axis
        /// appends one item, so the list follows this order and holds at most five entries. An
        /// empty list becomes null.
        /// </summary>
        private static List<ChartAxis> ExtractAxes(Microsoft.Office.Interop.PowerPoint.Chart chart)
        {
            var result = new List<ChartAxis>();

            TryAddAxis(chart, Microsoft.Office.Core.XlAxisType.xlCategory, Microsoft.Office.Interop.PowerPoint.XlAxisGroup.xlPrimary, result);
            TryAddAxis(chart, Microsoft.Office.Core.XlAxisType.xlValue, Microsoft.Office.Interop.PowerPoint.XlAxisGroup.xlPrimary, result);
            TryAddAxis(chart, Microsoft.Office.Core.XlAxisType.xlSeriesAxis, Microsoft.Office.Interop.PowerPoint.XlAxisGroup.xlPrimary, result);
            TryAddAxis(chart, Microsoft.Office.Core.XlAxisType.xlCategory, Microsoft.Office.Interop.PowerPoint.XlAxisGroup.xlSecondary, result);
            TryAddAxis(chart, Microsoft.Office.Core.XlAxisType.xlValue, Microsoft.Office.Interop.PowerPoint.XlAxisGroup.xlSecondary, result);

            return result.Count > 0 ? result : null;
        }

        /// <summary>
        /// An axis that reads as null appends nothing. Type-specific properties are chosen by the
        /// requested axisType, not by the Type read back: CategoryType is read only for category
        /// axes, and MinimumScale, MaximumScale and ScaleType only for value axes. Every other case
        /// leaves those fields null.
        /// </summary>
        private static void TryAddAxis(
            Microsoft.Office.Interop.PowerPoint.Chart chart,
            Microsoft.Office.Core.XlAxisType axisType,
            Microsoft.Office.Interop.PowerPoint.XlAxisGroup axisGroup,
            List<ChartAxis> result)
        {
            var axis = ComSafeAccessor.TryGet(() => (Microsoft.Office.Interop.PowerPoint.Axis)chart.Axes(axisType, axisGroup));
            if (axis == null)
            {
                return;
            }

            // The axis title text is fetched only when HasTitle reads true. Otherwise AxisTitle
            // stays null, while HasTitle records the false or null value as read.
            var hasTitle = ComSafeAccessor.TryGetAsNullable(() => axis.HasTitle);
            string axisTitle = null;
            if (hasTitle == true)
            {
                var titleObj = ComSafeAccessor.TryGet(() => axis.AxisTitle);
                if (titleObj != null)
                {
                    axisTitle = ComSafeAccessor.TryGet(() => titleObj.Text);
                }
            }

            // HasTitle is stored as read, so a chart that reports no title (false) stays distinct
            // from one whose flag could not be read (null).
            result.Add(new ChartAxis
            {
                Type = ComSafeAccessor.TryGetAsNullable(() => axis.Type)
                    .ConvertIfHasValue(ChartEnumConverter.ConvertAxisType),
                AxisGroup = ComSafeAccessor.TryGetAsNullable(() => axis.AxisGroup)
                    .ConvertIfHasValue(ChartEnumConverter.ConvertAxisGroup),
                CategoryType = axisType == Microsoft.Office.Core.XlAxisType.xlCategory
                    ? ComSafeAccessor.TryGetAsNullable(() => axis.CategoryType)
                        .ConvertIfHasValue(ChartEnumConverter.ConvertCategoryType)
                    : null,
                MinimumScale = axisType == Microsoft.Office.Core.XlAxisType.xlValue
                    ? ComSafeAccessor.TryGetAsNullable(() => axis.MinimumScale)
                    : null,
                MaximumScale = axisType == Microsoft.Office.Core.XlAxisType.xlValue
                    ? ComSafeAccessor.TryGetAsNullable(() => axis.MaximumScale)
                    : null,
                ScaleType = axisType == Microsoft.Office.Core.XlAxisType.xlValue
                    ? ComSafeAccessor.TryGetAsNullable(() => axis.ScaleType)
                        .ConvertIfHasValue(ChartEnumConverter.ConvertScaleType)
                    : null,
                ReversePlotOrder = ComSafeAccessor.TryGetAsNullable(() => axis.ReversePlotOrder),
                HasTitle = hasTitle,
                AxisTitle = axisTitle,
            });
        }

        /// <summary>
        /// Outer bounds and Inside bounds are read by separate calls, so any single coordinate can
        /// be null on its own while the rest are filled.
        /// </summary>
        private static ChartPlotArea ExtractPlotArea(Microsoft.Office.Interop.PowerPoint.Chart chart)
        {
            var plotArea = ComSafeAccessor.TryGet(() => chart.PlotArea);
            if (plotArea == null)
            {
                return null;
            }

            return new ChartPlotArea
            {
                Top = ComSafeAccessor.TryGetAsNullable(() => plotArea.Top),
                Left = ComSafeAccessor.TryGetAsNullable(() => plotArea.Left),
                Width = ComSafeAccessor.TryGetAsNullable(() => plotArea.Width),
                Height = ComSafeAccessor.TryGetAsNullable(() => plotArea.Height),
                InsideTop = ComSafeAccessor.TryGetAsNullable(() => plotArea.InsideTop),
                InsideLeft = ComSafeAccessor.TryGetAsNullable(() => plotArea.InsideLeft),
                InsideWidth = ComSafeAccessor.TryGetAsNullable(() => plotArea.InsideWidth),
                InsideHeight = ComSafeAccessor.TryGetAsNullable(() => plotArea.InsideHeight),
            };
        }

        /// <summary>
        /// Only position and size are read here, each on its own, so a missing value nulls just
        /// that field.
        /// </summary>
        private static ChartArea ExtractChartArea(Microsoft.Office.Interop.PowerPoint.Chart chart)
        {
            var chartArea = ComSafeAccessor.TryGet(() => chart.ChartArea);
            if (chartArea == null)
            {
                return null;
            }

            return new ChartArea
            {
                Top = ComSafeAccessor.TryGetAsNullable(() => chartArea.Top),
                Left = ComSafeAccessor.TryGetAsNullable(() => chartArea.Left),
                Width = ComSafeAccessor.TryGetAsNullable(() => chartArea.Width),
                Height = ComSafeAccessor.TryGetAsNullable(() => chartArea.Height),
            };
        }

        /// <summary>
        /// The chart's groups are counted by calling ChartGroups with the index omitted and
        /// checking the type of the result. A ChartGroups collection gives its Count, a single
        /// ChartGroup gives 1, and any other non-null object is logged and gives null. The whole
        /// probe runs inside one TryGet, so a failure at any step yields the accessor's result
        /// instead of a count.
        /// </summary>
        static int? ExtractChartGroupCount(Microsoft.Office.Interop.PowerPoint.Chart interopChart)
        {
            var count = ComSafeAccessor.TryGet(() =>
            {
                var chartGroups = interopChart.ChartGroups(System.Type.Missing);

                if (chartGroups is Microsoft.Office.Interop.PowerPoint.ChartGroups groups)
                {
                    return (int?)groups.Count;
                }

                if (chartGroups is Microsoft.Office.Interop.PowerPoint.ChartGroup)
                {
                    return 1;
                }

                if (chartGroups != null)
                {
                    // Information.TypeName from Microsoft.VisualBasic reports the COM type name,
                    // which GetType on a COM wrapper object would not reveal.
                    var actualType = Information.TypeName(chartGroups);
                    OfficeExtractorLogger.Debug(
                        "Unexpected chart group type encountered: " + actualType);
                }

                return null;
            });

            return count;
        }
    }
}
