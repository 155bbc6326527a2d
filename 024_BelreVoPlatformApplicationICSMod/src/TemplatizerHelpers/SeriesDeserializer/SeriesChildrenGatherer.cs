/*
 * Finds the data children of a series read from a chart template. Templates at version 6.5 or
 * later look the children up by name in the series-to-child map. They use the serialized series
 * name when one is given, and otherwise the template series name if the template lists it as a
 * drawing tool. Older templates delegate to FdsChartToIcsSeriesDataMap. TryGetChildren reports a
 * series it cannot resolve by returning false, while GetChildren throws FormatException.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.IcsChartTemplateLib;
using JetBrains.Annotations;

namespace BelreVo.Platform.Application.ICS.Model.TemplatizerHelpers.SeriesDeserializer
{
    internal static class SeriesChildrenGatherer
    {
        public static bool TryGetChildren(
            [NotNull] ChartTemplate chartTemplate,
            [NotNull] IDictionary<string, IDictionary<string, ICS_Data>> seriesAndChildIdToDataMap,
            [NotNull] FdsChartToIcsSeriesDataMap fdsChartToIcsSeriesDataMap,
            [CanBeNull] IcsSeries icsSeries,
            [NotNull] Series series,
            out IEnumerable<ICS_Data> children)
        {
            Contract.Requires(chartTemplate != null);
            Contract.Requires(seriesAndChildIdToDataMap != null);
            Contract.Requires(fdsChartToIcsSeriesDataMap != null);
            Contract.Requires(series != null);

            children = null;

            // Templates from 6.5 onwards, including any later major version, take this path.
            if (chartTemplate.Version.Major > 6 || (chartTemplate.Version.Major == 6 && chartTemplate.Version.Minor >= 5))
            {
                // The serialized series takes precedence, and its Name must already be a key in
                // the map, because the indexer is used without a TryGetValue guard.
                if (icsSeries != null)
                {
                    children = seriesAndChildIdToDataMap[icsSeries.Name].Values;
                }
                else if (IsSeriesDrawingTool(chartTemplate, series))
                {
                    children = seriesAndChildIdToDataMap[series.Name].Values;
                }
                else
                {
                    return false;
                }
            }
            else
            {
                // Versions before 6.5, such as 6.4 or 5.9, use the FdsChart map, and that call's
                // own success flag becomes the result.
                return fdsChartToIcsSeriesDataMap.TryGetIcsDataChildrenFromFdsChartSeries(series, out children);
            }

            return true;
        }

        public static IEnumerable<ICS_Data> GetChildren(
            [NotNull] ChartTemplate chartTemplate,
            [NotNull] IDictionary<string, IDictionary<string, ICS_Data>> seriesAndChildIdToDataMap,
            [NotNull] FdsChartToIcsSeriesDataMap fdsChartToIcsSeriesDataMap,
            [CanBeNull] IcsSeries icsSeries,
            [NotNull] Series series)
        {
            Contract.Requires(chartTemplate != null);
            Contract.Requires(seriesAndChildIdToDataMap != null);
            Contract.Requires(fdsChartToIcsSeriesDataMap != null);
            Contract.Requires(series != null);

            IEnumerable<ICS_Data> children;
            // Same cut-off as TryGetChildren: 6.5 and 7.0 take the name-keyed path, while 6.4 and
            // 5.9 do not.
            if (chartTemplate.Version.Major > 6 || (chartTemplate.Version.Major == 6 && chartTemplate.Version.Minor >= 5))
            {
                if (icsSeries != null)
                {
                    children = seriesAndChildIdToDataMap[icsSeries.Name].Values;
                }
                else if (IsSeriesDrawingTool(chartTemplate, series))
                {
                    children = seriesAndChildIdToDataMap[series.Name].Values;
                }
                else
                {
                    throw new FormatException("Can't get children of series " + series.Name);
                }
            }
            else
            {
                // The bool result is not used, so the returned sequence is whatever this call
                // writes to children.
                fdsChartToIcsSeriesDataMap.TryGetIcsDataChildrenFromFdsChartSeries(series, out children);
            }

            return children;
        }

        private static bool IsSeriesDrawingTool([NotNull] ChartTemplate template, [NotNull] Series series)
        {
            Contract.Requires(series != null);
            // The match is ordinal, so the case must agree exactly, and Any stops at the first
            // drawing tool with the same name.
            return template.SeriesDrawingTools.Where(drawingTool => drawingTool.Name.Equals(series.Name, StringComparison.Ordinal)).Any();
        }
    }
}
