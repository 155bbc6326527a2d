/*
 * Upgrades the series information and data children of series read from templates older than 6.2.
 * For such a series that is not a drawing tool, it first injects roles for unknown draw styles.
 * When needed, it then builds a color data object, adds it to the children, registers it on the
 * chart and in the series-to-child map, and records it in the series information. Newer templates
 * and drawing tools get back the original series information together with a copied child list.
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
    internal static class SeriesInfoUpgrader
    {
        public static SeriesInfoChildrenListTuple UpgradeSeriesInfoAndCalculateNewDataChildren(
            [NotNull] ChartTemplate template,
            [NotNull] IEnumerable<SeriesDrawingData> tools,
            [NotNull] SeriesInfo oldSeriesInfo,
            IEnumerable<ICS_Data> children,
            [NotNull] Series series,
            [NotNull] FdsChartToIcsSeriesDataMap fdsChartToIcsSeriesDataMap,
            [NotNull] ICS_State state,
            [NotNull] ICS_Chart chart,
            [NotNull] IDictionary<string, IDictionary<string, ICS_Data>> seriesAndChildIdToDataMap)
        {
            // Stays the original object unless one of the upgrade steps below replaces it.
            var newSeriesInfo = oldSeriesInfo;
            // Builds a fresh list so the helpers can add to it without touching the caller's
            // sequence; null children become an empty list.
            var dataChildren = new List<ICS_Data>(children ?? Enumerable.Empty<ICS_Data>());

            // Only versions below 6.2 are upgraded: 6.1 and 5.8 qualify, while 6.2 and 7.0 do not.
            if (template.Version.Major < 6 || (template.Version.Major == 6 && template.Version.Minor < 2))
            {
                // A series whose name exactly matches a drawing-tool entry skips both upgrade
                // steps.
                if (!tools.Any(sds => sds.Name == series.Name))
                {
                    newSeriesInfo = UnknownDrawStyleUpgradeHelpers.InjectUnknownDrawStyleRoles(series, oldSeriesInfo, dataChildren, fdsChartToIcsSeriesDataMap);

                    // Checked after role injection, on the same child list that step received.
                    if (ColorDataUpgradeHelpers.NeedsColorDataInjection(series, dataChildren, template))
                    {
                        // Receives the series information returned by role injection, so the
                        // results of both upgrades build on each other.
                        newSeriesInfo = CreateProcessAndInjectColorData(state, series, newSeriesInfo, dataChildren, seriesAndChildIdToDataMap, chart);
                    }
                }
            }

            return new SeriesInfoChildrenListTuple(newSeriesInfo, dataChildren);
        }

        private static SeriesInfo CreateProcessAndInjectColorData([NotNull] ICS_State state, Series series, [NotNull] SeriesInfo oldSeriesInfo, [NotNull] IList<ICS_Data> dataChildren, [NotNull] IDictionary<string, IDictionary<string, ICS_Data>> seriesAndChildIdToDataMap, [NotNull] ICS_Chart chart)
        {
            var colorData = ColorDataUpgradeHelpers.CreateColorIcsData(state, series);
            ColorDataUpgradeHelpers.InjectColorData(colorData, dataChildren);

            // Keys the color data under the series name and then its Y member's name; the 6.5+
            // path in SeriesChildrenGatherer reads children by that series-name key.
            AddIcsDataObjectToChartCollection(chart, colorData, series.Name, colorData.Y.Name, seriesAndChildIdToDataMap);

            return ColorDataUpgradeHelpers.AddColorDataToSeriesInfo(oldSeriesInfo, colorData);
        }

        private static void AddIcsDataObjectToChartCollection(ICS_Chart chart, ICS_Data data, string parentSeries, string nameKey, IDictionary<string, IDictionary<string, ICS_Data>> seriesAndChildIdToDataMap)
        {
            chart._icsDataObjects.Add(data);
            AddSeriesToIcsDataMapping(data, parentSeries, nameKey, seriesAndChildIdToDataMap);
        }

        private static void AddSeriesToIcsDataMapping(ICS_Data data, string parentSeries, string nameKey, IDictionary<string, IDictionary<string, ICS_Data>> seriesAndChildIdToDataMap)
        {
            IDictionary<string, ICS_Data> childIdToDataMap;
            // Creates the inner map the first time a series gets a child. An existing entry with
            // the same nameKey is overwritten rather than duplicated.
            if (!seriesAndChildIdToDataMap.TryGetValue(parentSeries, out childIdToDataMap))
            {
                childIdToDataMap = new Dictionary<string, ICS_Data>();
                seriesAndChildIdToDataMap[parentSeries] = childIdToDataMap;
            }

            childIdToDataMap[nameKey] = data;
        }

        /// <summary>
        /// Exposes the upgraded series information and child list under readable names instead of
        /// Item1 and Item2.
        /// </summary>
        internal sealed class SeriesInfoChildrenListTuple : Tuple<SeriesInfo, IEnumerable<ICS_Data>>
        {
            public SeriesInfoChildrenListTuple(SeriesInfo item1, IEnumerable<ICS_Data> item2) : base(item1, item2)
            {
            }

            public SeriesInfo SeriesInfo
            {
                get { return Item1; }
            }

            public IEnumerable<ICS_Data> DataChildren
            {
                get { return Item2; }
            }
        }
    }
}
