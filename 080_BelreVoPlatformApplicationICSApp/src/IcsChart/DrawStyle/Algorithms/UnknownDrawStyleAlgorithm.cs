/*
 * Builds the parent and child structure of a chart series from data proxies whose draw-style roles
 * are dotted index strings. A role with one index marks a root item placed at that index. A role
 * with two or more indexes marks a child: the first index selects the parent root, and the second
 * gives its position among that parent's children. StructureDataChildren groups each root's
 * children by first index and passes their names to the parent's X or Y data presenter.
 * GetChildrenEnumerableForDrawStyleInOrder returns the roots' names in role order, and both
 * rebuild the hierarchy from DataProxiesByRoles on every call.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using BelreVo.Platform.Application.ICS.Core.IEnumerableExtensions;
using BelreVo.Platform.Application.ICS.Model;
using BelreVo.Platform.Application.ICS.Model.Proxies;
using log4net;


namespace BelreVo.Platform.Application.ICS.Application.IcsChart.DrawStyle.Algorithms
{
    /// <summary>
    /// Draw style algorithm for handling unrecognized draw styles
    /// </summary>
    public sealed class UnknownDrawStyleAlgorithm : DrawStyleAlgorithm
    {
        public UnknownDrawStyleAlgorithm(AlgorithmApplyDrawStyleParameters parameters)
            : base(parameters)
        {
        }


        private static readonly ILog Log = LogManager.GetLogger(typeof(UnknownDrawStyleAlgorithm));

        /// <summary>
        /// A role counts as a root when it parsed to exactly one index, such as "2"; "2.1" gives
        /// two indexes and marks a child.
        /// </summary>
        private static bool IsRootNode<T>(ICollection<T> drawStyleRoles)
        {
            return 1 == drawStyleRoles.Count;
        }

        /// <summary>
        /// Result of GenerateHierarchyMap: roots indexed by their role index, and each parent's
        /// children indexed by their position.
        /// </summary>
        private class FdsChartDataHierarchyMap
        {
            public IList<DataProxy> RootDataItems { get; set; }
            public IDictionary<DataProxy, IList<DataProxy>> DataDescendants { get; set; }
        }


        /// <summary>
        /// Splits each role key on dots, dropping empty segments, and parses every part with
        /// int.Parse under the current culture, so "2.1" becomes [2, 1] and "1..0" becomes [1, 0].
        /// A non-numeric part throws FormatException, and the same DataProxy under two keys throws
        /// on Add.
        /// </summary>
        private static IDictionary<DataProxy, int[]> BreakUpDrawStyleRoles(IEnumerable<KeyValuePair<string, DataProxy>> rawDataToDrawStyleRole)
        {
            var result = new Dictionary<DataProxy, int[]>();
            foreach (var style in rawDataToDrawStyleRole)
            {
                var currentItem = style.Value;
                var roles = style.Key.Split(new[] { '.' }, StringSplitOptions.RemoveEmptyEntries).Select(int.Parse).ToArray();
                result.Add(currentItem, roles);
            }
            return result;
        }

        /// <summary>
        /// Given a dictionary of each DataProxy to an array of size 3 containing 
        /// Index of Draw Style Hierarchy, Index in Draw Style, SeriesDetailType index. 
        ///
        /// Return the FdsChartDataHierarchyMap which contains a the list of Root data items
        /// (data items that have no parent children) and a mapping of each data item 
        /// to a list of their direct children.
        /// </summary>
        private static FdsChartDataHierarchyMap GenerateHierarchyMap(IDictionary<DataProxy, int[]> dataToDrawStyleMap)
        {
            var rootDataItems = new List<DataProxy>();
            var dataDescendantMapping = new Dictionary<DataProxy, IList<DataProxy>>();
            var reverseMapping = new Dictionary<int, DataProxy>();
            // Roots must be mapped first, because MapDataDescendants finds each child's parent
            // through the index-to-root lookup filled here.
            MapRootItems(dataToDrawStyleMap, rootDataItems, reverseMapping);
            MapDataDescendants(dataToDrawStyleMap, reverseMapping, dataDescendantMapping);
            return new FdsChartDataHierarchyMap
                       {
                           RootDataItems = rootDataItems,
                           DataDescendants = dataDescendantMapping
                       };
        }

        private static void MapDataDescendants(IEnumerable<KeyValuePair<DataProxy, int[]>> dataToDrawStyleMap, IDictionary<int, DataProxy> reverseMapping, IDictionary<DataProxy, IList<DataProxy>> dataDescendantMapping)
        {
            foreach (var dataToDrawStyleMapping in dataToDrawStyleMap)
            {
                var icsData = dataToDrawStyleMapping.Key;
                var dataBrokenUpIntoIndexes = dataToDrawStyleMapping.Value;
                // Roots were handled by MapRootItems; only multi-index roles become children.
                if (IsRootNode(dataToDrawStyleMapping.Value)) continue;
                var primaryDimensionIndex = dataBrokenUpIntoIndexes[0];
                var descendantIndex = dataBrokenUpIntoIndexes[1];
                // Throws KeyNotFoundException when no root was registered for the child's first
                // index, either directly or through the Y root standing in for the X index.
                var parentOfCurrentData = reverseMapping[primaryDimensionIndex];
                IList<DataProxy> currentParentsDescendants;
                if (!dataDescendantMapping.TryGetValue(parentOfCurrentData,
                                                       out currentParentsDescendants))
                {
                    currentParentsDescendants = new List<DataProxy>();
                    dataDescendantMapping.Add(parentOfCurrentData, currentParentsDescendants);
                }
                // Grows the parent's list before the indexed write, so children may arrive in any
                // order; for "2.1" the child lands at position 1 of root 2's list, and later loops
                // skip null entries.
                ExpandListIfNecesary(descendantIndex, currentParentsDescendants);
                currentParentsDescendants[descendantIndex] = icsData;
            }
        }

        private static void MapRootItems(IEnumerable<KeyValuePair<DataProxy, int[]>> dataToDrawStyleMap, IList<DataProxy> rootDataItems, IDictionary<int, DataProxy> reverseMapping)
        {
            foreach (var dataToDrawStyleMapping in dataToDrawStyleMap)
            {
                var icsData = dataToDrawStyleMapping.Key;
                var dataBrokenUpIntoIndexes = dataToDrawStyleMapping.Value;
                if (!IsRootNode(dataBrokenUpIntoIndexes)) continue;
                var majorRoleIndex = dataBrokenUpIntoIndexes[0];
                ExpandListIfNecesary(majorRoleIndex, rootDataItems);
                rootDataItems[majorRoleIndex] = icsData;
                // Add throws if two roots share one index.
                reverseMapping.Add(majorRoleIndex, icsData);

                AddPrimaryXDimensionIfIndexIsYDimension(majorRoleIndex, reverseMapping, icsData);
            }
        }

        /// <summary>
        /// A root at the Y dimension index is also registered under the X dimension index, so
        /// children whose first index is the X dimension attach to that Y root and later go to its
        /// X presenter.
        /// </summary>
        private static void AddPrimaryXDimensionIfIndexIsYDimension(int majorIndex, IDictionary<int, DataProxy> reverseMapping, DataProxy icsData)
        {
            if (majorIndex == FdsChartConstants.IndexOfSeriesYDimension)
            {
                reverseMapping[FdsChartConstants.IndexOfSeriesXDimension] = icsData;
            }
        }

        protected override void StructureDataChildren(IcsSeriesViewModel seriesPresenter)
        {
            var brokenUpIndexes = BreakUpDrawStyleRoles(DataProxiesByRoles);
            var hierarchyMapping = GenerateHierarchyMap(brokenUpIndexes);

            // Null slots are dropped, and roots without any children are skipped below.
            IList<DataProxy> leafNodes = hierarchyMapping.RootDataItems.WhereNotNull().ToList();

            foreach (var data in leafNodes)
            {
                IList<DataProxy> children;
                if (!hierarchyMapping.DataDescendants.TryGetValue(data, out children))
                {
                    continue;
                }
                var childrenNamesMap = new Dictionary<int, IList<string>>();
                // Children are grouped by their own first index, since one parent may hold
                // children for both its X and Y presenters.
                MapChildrenToPrimaryXorY(children, brokenUpIndexes, childrenNamesMap);
                SetChildrenOnFdsChart(seriesPresenter, childrenNamesMap, data);
            }
        }



        private static void SetChildrenOnFdsChart(IcsSeriesViewModel seriesPresenter, Dictionary<int, IList<string>> childrenNamesMap,
                                                  DataProxy parentData)
        {
            foreach (var childrenNames in childrenNamesMap)
            {
                var index = childrenNames.Key;
                var children = childrenNames.Value;
                // Children grouped under the X dimension index go to the presenter named by the
                // parent's X, those under the primary Y role index to the presenter named by its
                // Y; any other index is only logged, and its children are not set.
                if (index == FdsChartConstants.IndexOfSeriesXDimension)
                {
                    seriesPresenter.GetDataPresenterOrThrow(parentData.X.Name)
                                   .SetChildren(children);
                }
                else if (index == int.Parse(UnknownDrawStyleCategory.Instance.PrimaryYDimensionRole, CultureInfo.InvariantCulture))
                {
                    seriesPresenter.GetDataPresenterOrThrow(parentData.Y.Name)
                                   .SetChildren(children);
                }
                else
                {
                    Log.Warn("Unknown Major Index found during setting of FC_Data children on the chart");
                }
            }
        }

        private static void MapChildrenToPrimaryXorY(IEnumerable<DataProxy> candidateChildren, IDictionary<DataProxy, int[]> brokenUpIndexes,
                                                     Dictionary<int, IList<string>> childrenNamesMap)
        {
            foreach (var childXValue in candidateChildren)
            {
                // Null gaps in the child list are skipped; each remaining child adds its Y name,
                // not its X name, to the list for its first index.
                if (childXValue == null) continue;
                var indexes = brokenUpIndexes[childXValue];
                var primaryDimensionIndex = indexes[0];
                IList<string> childrenNames;
                if (!childrenNamesMap.TryGetValue(primaryDimensionIndex, out childrenNames))
                {
                    childrenNames = new List<string>();
                    childrenNamesMap[primaryDimensionIndex] = childrenNames;
                }
                childrenNames.Add(childXValue.Y.Name);
            }
        }


        protected override IEnumerable<string> GetChildrenEnumerableForDrawStyleInOrder(IcsDrawStyle drawStyle)
        {
            // Since we won't changes the DrawStyle role indices
            // and this DrawStyle has multiple hierarchies under multiple indices,
            // Then the ordering should be the same.
            // The values may be null but all children are present.
            IList<DataProxy> rootDataItems = GenerateHierarchyMap(BreakUpDrawStyleRoles(DataProxiesByRoles)).RootDataItems;
            // Slots start as the entries GenerateListOfEmptyStrings produces and are overwritten
            // only where a root exists; a root index beyond the initial size grows the list.
            var leafNodes = GenerateListOfEmptyStrings(FdsChartConstants.SizeOfSeriesChildrenArray);
            var yRoleIndex = int.Parse(UnknownDrawStyleCategory.Instance.PrimaryYDimensionRole);
            for (var i = 0; i < rootDataItems.Count; ++i)
            {
                var data = rootDataItems[i];
                if (data == null)
                {
                    continue;
                }
                ExpandListIfNecesary(i, leafNodes);
                var yName = data.Y.Name;
                // Each root's Y name goes to the slot matching its root index, so a root at index
                // 3 writes slot 3.
                leafNodes[i] = yName;
                if (i != yRoleIndex)
                {
                    continue;
                }
                var primaryXName = data.X.Name;
                // Only the root at the primary Y role index also writes its X name, always into
                // slot 1, replacing whatever an earlier root in the loop put there.
                leafNodes[1] = primaryXName;
            }
            return leafNodes;
        }
    }
}
