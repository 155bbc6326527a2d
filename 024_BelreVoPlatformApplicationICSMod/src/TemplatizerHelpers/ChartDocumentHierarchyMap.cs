/*
 * Indexes a ChartDocument's series, data and plots into lookup tables of names, parents and
 * children so they can be queried without walking the document again. GenerateMap is the only way
 * to build an instance. It runs a fixed pipeline: name and id indexes first, then series-to-data
 * children, then one level of data children, then their union, then the inverse of that union.
 * Plot and series-to-series sets are built separately from the name index. Each public property
 * hands back a fresh dictionary over the same value collections.
 */
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using BelreVo.Platform.Application.ICS.Core.IEnumerableExtensions;
using BelreVo.Platform.Application.ICS.IcsChartTemplateLib;

namespace BelreVo.Platform.Application.ICS.Model.TemplatizerHelpers
{
    /// <summary>
    /// Immutable at the reference level: fields are set once by the private constructor and never
    /// reassigned.
    /// </summary>
    public sealed class ChartDocumentHierarchyMap
    {
        /// <summary>
        /// Series keyed by Name; also used to resolve plot and series child ids.
        /// </summary>
        private readonly IDictionary<string, Series> _seriesMap;
        /// <summary>
        /// ChartData keyed by Id; every data child id is resolved through this.
        /// </summary>
        private readonly IDictionary<string, ChartData> _dataMap;

        /// <summary>
        /// Each series to the data items its ChildIds name directly, in ChildIds order.
        /// </summary>
        private readonly
            IDictionary<Series, IEnumerable<ChartData>> _immediateSeriesChildrenMap;

        /// <summary>
        /// Each series to its direct data children, each followed by that item's own data children,
        /// so one extra level only; may hold repeats.
        /// </summary>
        private readonly IDictionary<Series, IEnumerable<ChartData>> _allSeriesChildrenMap;
        /// <summary>
        /// Inverse of _allSeriesChildrenMap; data with no series ancestor has no entry.
        /// </summary>
        private readonly IDictionary<ChartData, IEnumerable<Series>> _dataParentMap;
        /// <summary>
        /// Keyed only by data that is a direct child of some series, mapping to that item's direct
        /// data children.
        /// </summary>
        private readonly IDictionary<ChartData, IEnumerable<ChartData>> _dataDescendantsMap;

        /// <summary>
        /// Each plot to the distinct series its ChildIds name.
        /// </summary>
        private readonly IDictionary<Plot, ISet<Series>> _plotChildrenMap;

        /// <summary>
        /// Each series to the distinct series its ChildIds name; ids naming data are not matched
        /// here.
        /// </summary>
        private readonly IDictionary<Series, ISet<Series>> _seriesToSeriesChildrenMap;

        /// <summary>
        /// Every property below copies the key/value pairs into a new Dictionary, so callers may
        /// add or remove keys freely, but the value sets and lists are the instances held here.
        /// </summary>
        public IDictionary<Series, ISet<Series>> SeriesToSeriesChildrenMap
        {
            get { return new Dictionary<Series, ISet<Series>>(_seriesToSeriesChildrenMap); }
        }

        public IDictionary<Plot, ISet<Series>> PlotChildrenMap
        {
            get { return new Dictionary<Plot, ISet<Series>>(_plotChildrenMap); }
        }

        public IDictionary<string, Series> SeriesMap
        {
            get { return new Dictionary<string, Series>(_seriesMap); }
        }

        public IDictionary<string, ChartData> DataMap
        {
            get { return new Dictionary<string, ChartData>(_dataMap); }
        }

        public IDictionary<Series, IEnumerable<ChartData>> ImmediateSeriesDataChildrenMap
        {
            get
            {
                return
                    new Dictionary<Series, IEnumerable<ChartData>>(_immediateSeriesChildrenMap);
            }
        }

        public IDictionary<Series, IEnumerable<ChartData>> AllSeriesDataChildrenMap
        {
            get { return new Dictionary<Series, IEnumerable<ChartData>>(_allSeriesChildrenMap); }
        }

        public IDictionary<ChartData, IEnumerable<Series>> DataParentMap
        {
            get { return new Dictionary<ChartData, IEnumerable<Series>>(_dataParentMap); }
        }

        public IDictionary<ChartData, IEnumerable<ChartData>> DataDescendantsMap
        {
            get { return new Dictionary<ChartData, IEnumerable<ChartData>>(_dataDescendantsMap); }
        }

        /// <summary>
        /// Private so that the maps can only come from GenerateMap, which keeps them mutually
        /// consistent.
        /// </summary>
        private ChartDocumentHierarchyMap
        (
            IDictionary<string, Series> seriesMap,
            IDictionary<string, ChartData> dataMap,
            IDictionary<Series, IEnumerable<ChartData>> immediateSeriesChildrenMap,
            IDictionary<Series, IEnumerable<ChartData>> allSeriesChildrenMap,
            IDictionary<ChartData, IEnumerable<Series>> dataParentMap,
            IDictionary<ChartData, IEnumerable<ChartData>> dataDescendantsMap,
            IDictionary<Plot, ISet<Series>> plotChildrenMap,
            IDictionary<Series, ISet<Series>> seriesToSeriesChildrenMap
        )
        {
            // Declares non-null preconditions for every map through Code Contracts.
            Contract.Requires(seriesMap != null);
            Contract.Requires(dataMap != null);
            Contract.Requires(immediateSeriesChildrenMap != null);
            Contract.Requires(allSeriesChildrenMap != null);
            Contract.Requires(dataParentMap != null);
            Contract.Requires(dataDescendantsMap != null);
            Contract.Requires(plotChildrenMap != null);
            Contract.Requires(seriesToSeriesChildrenMap != null);

            _seriesMap = seriesMap;
            _dataMap = dataMap;
            _immediateSeriesChildrenMap = immediateSeriesChildrenMap;
            _allSeriesChildrenMap = allSeriesChildrenMap;
            _dataParentMap = dataParentMap;
            _dataDescendantsMap = dataDescendantsMap;
            _plotChildrenMap = plotChildrenMap;
            _seriesToSeriesChildrenMap = seriesToSeriesChildrenMap;
        }

        /// <summary>
        /// Order matters: each step consumes the output of earlier ones. Example: series S with
        /// ChildIds ["d1", null, "x"] and data d1 whose ChildIds are ["d2"] gives immediate S→[d1],
        /// descendants d1→[d2], all S→[d1, d2], parents d1→{S} and d2→{S}.
        /// </summary>
        public static ChartDocumentHierarchyMap GenerateMap(ChartDocument document)
        {
            // ToDictionary throws if two series share a Name.
            var seriesMap = WalkSeries(document);
            // Throws likewise on a duplicate data Id.
            var dataMap = WalkData(document);
            var immediateSeriesDataChildrenMap = WalkSeriesImmediateChildren(seriesMap, dataMap);
            // Must receive the same immediate map that WalkSeriesAllChildren gets, or the indexer
            // lookup there fails.
            var dataDescendantsMap = WalkDataChildren(immediateSeriesDataChildrenMap, dataMap);
            var allSeriesDataChildrenMap = WalkSeriesAllChildren
            (
                immediateSeriesDataChildrenMap,
                dataDescendantsMap
            );
            var dataParentMap = GenerateDataToSeriesParentMapping(allSeriesDataChildrenMap);

            var plotChildrenMap = GeneratePlotToChildrenMap(document.Plots, seriesMap);
            var seriesToSeriesChildrenMap = GenerateSeriesToSeriesChildrenMap
            (
                document.Series,
                seriesMap
            );

            return new ChartDocumentHierarchyMap
            (
                seriesMap,
                dataMap,
                immediateSeriesDataChildrenMap,
                allSeriesDataChildrenMap,
                dataParentMap,
                dataDescendantsMap,
                plotChildrenMap,
                seriesToSeriesChildrenMap
            );
        }

        /// <summary>
        /// Indexes series by Name; a null Name makes ToDictionary throw.
        /// </summary>
        private static IDictionary<string, Series> WalkSeries(ChartDocument document)
        {
            return document.Series.ToDictionary(series => series.Name, series => series);
        }

        private static IDictionary<string, ChartData> WalkData(ChartDocument document)
        {
            return document.Data.ToDictionary(data => data.Id, data => data);
        }

        /// <summary>
        /// Ids that are null or not found in dataMap are skipped silently, so ids naming series or
        /// unknown items drop out.
        /// </summary>
        private static IDictionary<Series, IEnumerable<ChartData>>
            WalkSeriesImmediateChildren(
                IEnumerable<KeyValuePair<string, Series>> seriesMap,
                IDictionary<string, ChartData> dataMap
            )
        {
            var seriesChildrenMap = new Dictionary<Series, IEnumerable<ChartData>>();
            foreach (var entry in seriesMap)
            {
                var series = entry.Value;
                var children = new List<ChartData>();
                foreach (var childId in series.ChildIds.Where(item => item != null))
                {
                    ChartData childData;
                    // Only data ids resolve here; a series name in ChildIds finds nothing.
                    if (dataMap.TryGetValue(childId, out childData))
                    {
                        children.Add(childData);
                    }
                }

                // Add throws if the same series instance is met twice, which the name index
                // already rules out.
                seriesChildrenMap.Add(series, children);
            }

            return seriesChildrenMap;
        }

        /// <summary>
        /// Visits only data that some series names directly; deeper data never becomes a key.
        /// </summary>
        private static IDictionary<ChartData, IEnumerable<ChartData>> WalkDataChildren
        (
            IEnumerable<KeyValuePair<Series, IEnumerable<ChartData>>> seriesImmediateChildren,
            IDictionary<string, ChartData> dataMap
        )
        {
            var dataChildren = new Dictionary<ChartData, IEnumerable<ChartData>>();
            foreach (var seriesKvp in seriesImmediateChildren)
            {
                foreach (var data in seriesKvp.Value)
                {
                    var children = new List<ChartData>();

                    // Unlike the series walk, there is no filtering here: the indexer throws
                    // KeyNotFoundException for an unknown id and ArgumentNullException for a null
                    // one.
                    foreach (var childId in data.ChildIds)
                    {
                        var childData = dataMap[childId];

                        children.Add(childData);
                    }

                    // Data shared by several series is keyed once. Its children are rebuilt each
                    // time, but only the first list is kept.
                    if (!dataChildren.ContainsKey(data))
                    {
                        dataChildren.Add(data, children);
                    }
                }
            }

            return dataChildren;
        }

        /// <summary>
        /// Flattens one level: a series gets its direct data plus their direct children, not
        /// grandchildren.
        /// </summary>
        private static IDictionary<Series, IEnumerable<ChartData>>
            WalkSeriesAllChildren(
                IEnumerable<KeyValuePair<Series, IEnumerable<ChartData>>>
                    immediateSeriesChildren,
                IDictionary<ChartData, IEnumerable<ChartData>> dataDescendants
            )
        {
            var seriesChildrenMap = new Dictionary<Series, IEnumerable<ChartData>>();
            foreach (var immediateSeriesChildPair in immediateSeriesChildren)
            {
                var series = immediateSeriesChildPair.Key;
                var immediateDataChildren = immediateSeriesChildPair.Value;
                var dataChildrenAndDescendants = new List<ChartData>();

                foreach (var data in immediateDataChildren)
                {
                    dataChildrenAndDescendants.Add(data);

                    // Always found, because WalkDataChildren keyed every data item in the
                    // immediate map.
                    foreach (var child in dataDescendants[data])
                    {
                        dataChildrenAndDescendants.Add(child);
                    }
                }

                seriesChildrenMap.Add(series, dataChildrenAndDescendants);
            }

            return seriesChildrenMap;
        }

        /// <summary>
        /// Builds sets first so that a series reached through several paths is recorded once per
        /// data item.
        /// </summary>
        private static IDictionary<ChartData, IEnumerable<Series>>
            GenerateDataToSeriesParentMapping(
                IEnumerable<KeyValuePair<Series, IEnumerable<ChartData>>> allChildrenOfSeries
            )
        {
            var dataSeriesSetMap = new Dictionary<ChartData, ISet<Series>>();
            foreach (var seriesChildKvp in allChildrenOfSeries)
            {
                foreach (var child in seriesChildKvp.Value)
                {
                    ISet<Series> parents;
                    // A data item seen for the first time gets a new empty set before its parent
                    // is added.
                    if (!dataSeriesSetMap.TryGetValue(child, out parents))
                    {
                        parents = new HashSet<Series>();
                        dataSeriesSetMap.Add(child, parents);
                    }

                    var parent = seriesChildKvp.Key;
                    parents.Add(parent);
                }
            }

            // Copies into the declared return type. The values are the same HashSet instances.
            var dataSeriesMap = new Dictionary<ChartData, IEnumerable<Series>>();
            foreach (var kvp in dataSeriesSetMap)
            {
                dataSeriesMap.Add(kvp.Key, kvp.Value);
            }

            return dataSeriesMap;
        }

        /// <summary>
        /// ToDictionary throws if the same plot instance appears twice in plots.
        /// </summary>
        private static IDictionary<Plot, ISet<Series>> GeneratePlotToChildrenMap
        (
            IEnumerable<Plot> plots,
            IDictionary<string, Series> nameToSeriesMap
        )
        {
            return plots.ToDictionary
            (
                item => item,
                item => GetPlotChildren(item, nameToSeriesMap)
            );
        }

        /// <summary>
        /// Keys are the document's series instances, so every series gets an entry, possibly an
        /// empty set.
        /// </summary>
        private static IDictionary<Series, ISet<Series>> GenerateSeriesToSeriesChildrenMap
        (
            IEnumerable<Series> seriesParents,
            IDictionary<string, Series> nameToSeriesMap
        )
        {
            return seriesParents.ToDictionary
            (
                item => item,
                item => GetSeriesChildren(item, nameToSeriesMap)
            );
        }

        /// <summary>
        /// Resolves names to items; unknown names are dropped and repeated names collapse in the
        /// set. Passing a null name would throw in TryGetValue.
        /// </summary>
        private static ISet<TChild> GetChildren<TChild>
        (
            IDictionary<string, TChild> nameToChildMap,
            IEnumerable<string> childrenNames
        )
        {
            ISet<TChild> children = new HashSet<TChild>();
            foreach (var childName in childrenNames)
            {
                TChild child;
                if (nameToChildMap.TryGetValue(childName, out child))
                {
                    children.Add(child);
                }
            }

            return children;
        }

        /// <summary>
        /// Plot child ids go through WhereNotNull before lookup, so only names found in the series
        /// index become children.
        /// </summary>
        private static ISet<Series> GetPlotChildren
        (
            Plot plot,
            IDictionary<string, Series> nameToSeriesMap
        ) { return GetChildren(nameToSeriesMap, plot.ChildIds.WhereNotNull()); }

        /// <summary>
        /// Same lookup as for plots, applied to a series' own ChildIds against the series index.
        /// </summary>
        private static ISet<Series> GetSeriesChildren
        (
            Series seriesParent,
            IDictionary<string, Series> nameToSeriesMap
        ) { return GetChildren(nameToSeriesMap, seriesParent.ChildIds.WhereNotNull()); }
    }
}
