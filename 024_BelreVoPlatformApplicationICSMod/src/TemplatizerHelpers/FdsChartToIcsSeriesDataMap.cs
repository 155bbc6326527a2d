using BelreVo.Platform.Application.ICS.IcsChartTemplateLib;
using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;

namespace BelreVo.Platform.Application.ICS.Model.TemplatizerHelpers
{
    /// <summary>
    /// This object conducts FDS-Chart library object lookups on data structures that had been tokenized into
    /// a hiearchy map object. These data structures represent an FDS-Chart. Specifically, the FDS-Chart
    /// library object lookups are healthily abstracted to their respective object's name in the original FDS-Chart
    /// object graph. In addition, FDS-Chart series can be mapped to ICS data qualifier objects in order to
    /// facilitate mapping of the FDS-Chart object graph values to the ICS data qualifier object. This will 
    /// faciliate synchronization of updates to FDS-Chart and ICS libraries.
    /// </summary>
    public sealed class FdsChartToIcsSeriesDataMap
    {
        /// <summary>
        /// Tokenized FDS-Chart hierarchy map
        /// </summary>
        private readonly ChartDocumentHierarchyMap _hierarchyMap;

        /// <summary>
        /// Maps FDS-chart Series to ICS sets of an ICS data qualifier. Note that
        /// a many-to-many association exists within the ICS object graph. So, it is 
        /// a prudent measure to provide the actual set to this HashSet container.
        /// </summary>
        private readonly IDictionary<Series, ISet<ICS_Data>> _fdsChartSeriesToIcsDataMap;

        /// <summary>
        /// Maps an FDS-Chart series and data pair to the unique ICS data object
        /// </summary>
        private readonly IDictionary<SeriesChartDataTuple, ICS_Data> _fdsChartSeriesAndDataToIcsDataMap;

        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="hierarchyMap">A tokenized FDS-Chart hierarchy map</param>
        public FdsChartToIcsSeriesDataMap(ChartDocumentHierarchyMap hierarchyMap)
        {
            _hierarchyMap = hierarchyMap;
            // Both maps start empty. They are filled only through
            // AddFdsChartSeriesToIcsDataMapping, and nothing in this class removes entries.
            _fdsChartSeriesToIcsDataMap = new Dictionary<Series, ISet<ICS_Data>>();
            _fdsChartSeriesAndDataToIcsDataMap = new Dictionary<SeriesChartDataTuple, ICS_Data>();
        }
        /// <summary>
        /// Gets a map of all FDS-Chart object Series
        /// </summary>
        public IDictionary<string, Series> AllSeries { get { return _hierarchyMap.SeriesMap; } }

        /// <summary>
        /// Gets a series of all the FDS-Chart Series that have a data FDS-Chart object child
        /// </summary>
        /// <returns>Series objects that have data FDS-Chart object children</returns>
        public IEnumerable<Series> FdsChartSeriesWithDataChildren
        {
            get
            {
                foreach (var seriesChildren in _hierarchyMap.AllSeriesDataChildrenMap)
                {
                    var series = seriesChildren.Key;
                    // Any() only checks whether a series has at least one child. Series whose
                    // child collection is empty are skipped rather than yielded.
                    var hasChildren = seriesChildren.Value.Any();

                    if (!hasChildren)
                    {
                        continue;
                    }

                    yield return series;
                }
            }
        }

        /// <summary>
        /// Gets a series of all the FDS-Chart series that have a parent
        /// </summary>
        /// <returns>FDS-Chart series objecs that have parents</returns>
        public IEnumerable<Series> FdsChartSeriesWithParents
        {
            get
            {
                // All plot children are unioned with all series children. Union yields each
                // series once, and either map may be empty.
                var fromPlotChildren = (from fdsChartPlotToChildSet in _hierarchyMap.PlotChildrenMap
                    from seriesItem in fdsChartPlotToChildSet.Value
                    select seriesItem)
                    .Union(from fdsChartSeriesToSeriesSet in _hierarchyMap.SeriesToSeriesChildrenMap
                        from seriesItem in fdsChartSeriesToSeriesSet.Value
                        select seriesItem);

                return fromPlotChildren;
            }
        }

        /// <summary>
        /// Gets the FDS-Chart Series parents of given FDS-Chart data object parameter
        /// </summary>
        /// <param name="chartData">FDS-Chart data object</param>
        /// <param name="seriesParents">Series parents of chart data object parameter</param>
        /// <returns>True, if there exists FDS-Chart series parents of given FDS-Chart data object, otherwise false</returns>
        public bool TryGetFdsChartSeriesParentsOfFdsChartData(ChartData chartData, out IEnumerable<Series> seriesParents)
        {
           Contract.Requires(chartData != null, "chartData != null");
           // Looks up the data by id in DataMap and then its parents in DataParentMap. It returns
           // false when the id is unknown or the data has no parent entry.
           return TryGetWithInternalReferenceToObjectByUsingASemanticallySimilarObject(_hierarchyMap.DataMap, _hierarchyMap.DataParentMap, chartData.Id, out seriesParents);
        }

        /// <summary>
        /// Gets all the immediate and distance related FDS-Chart Data descendents of the given FDS-chart data given in arg
        /// </summary>
        /// <param name="chartData">FDS-Chart data object</param>
        /// <param name="chartDataDescendents">Descendents object of given FDS-Chart data parameter</param>
        /// <returns>True, if FDS-Chart Data descendents exist, otherwise false</returns>
        public bool TryGetFdsChartDataDescendantsFromFdsChartData(ChartData chartData, out IEnumerable<ChartData> chartDataDescendents)
        {
            Contract.Requires(chartData != null, "chartData != null");
            // Same two-step lookup as for parents, but it reads DataDescendantsMap, which by the
            // property's name holds all descendants and not only immediate ones.
            return TryGetWithInternalReferenceToObjectByUsingASemanticallySimilarObject(_hierarchyMap.DataMap, _hierarchyMap.DataDescendantsMap, chartData.Id, out chartDataDescendents);
        }

        /// <summary>
        /// Attempts to get an FDS-Chart Series object given an FDS-Chart
        /// Series name string value
        /// </summary>
        /// <param name="name">FDS-Chart Series name string value</param>
        /// <param name="series">FDS-Chart Series object</param>
        /// <returns>True, on success else false on failure</returns>
        public bool TryGetFdsChartSeriesFromName(string name, out Series series)
        {
            Contract.Requires(name != null, "name != null");

            return _hierarchyMap.SeriesMap.TryGetValue(name, out series);
        }

        /// <summary>
        /// Attempts to get an FDS-Chart Data object given an FDS-Chart
        /// Data name string value on success, else on failure the result is false
        /// </summary>
        /// <param name="name">FDS-Chart Data name string value</param>
        /// <param name="data">FDS-Chart Data object</param>
        /// <returns>True, on success else false on failure</returns>
        public bool TryGetFdsChartDataFromName(string name, out ChartData data)
        {
            Contract.Requires(name != null, "name != null");

            return _hierarchyMap.DataMap.TryGetValue(name, out data);
        }

        /// <summary>
        /// Attempts to get an distant and immediate FDS-Chart Data children
        /// objects given an FDS-Chart Series object, on success else on failure, the
        /// result is false
        /// </summary>
        /// <param name="parentSeries">FDS-Chart parent Series object</param>
        /// <param name="chartData">Distant and immediate FDS-Chart Data children objects</param>
        /// <returns>True, on success else false on failure</returns>
        public bool TryGetAllFdsChartDataChildrenFromFdsChartSeries(Series parentSeries, out IEnumerable<ChartData> chartData)
        {
            Contract.Requires(parentSeries != null, "parentSeries != null");

            // Keys by the series name, so the argument need not be the instance held in SeriesMap.
            // It reads AllSeriesDataChildrenMap, whereas the immediate variant below reads
            // ImmediateSeriesDataChildrenMap.
            return TryGetWithInternalReferenceToObjectByUsingASemanticallySimilarObject(
                _hierarchyMap.SeriesMap, 
                _hierarchyMap.AllSeriesDataChildrenMap, 
                parentSeries.Name, 
                out chartData);
        }

        /// <summary>
        /// Attempts to get immediate FDS-Chart Data children
        /// objects given an FDS-Chart Series object, on success else on failure, the
        /// result is false
        /// </summary>
        /// <param name="parentSeries">FDS-Chart parent Series object</param>
        /// <param name="chartData">Immediate FDS-Chart Data children objects</param>
        /// <returns>True, on success else false on failure</returns>
        public bool TryGetImmediateFdsChartDataChildrenFromFdsChartSeries(Series parentSeries, out IEnumerable<ChartData> chartData)
        {
            Contract.Requires(parentSeries != null, "parentSeries != null");

            return TryGetWithInternalReferenceToObjectByUsingASemanticallySimilarObject(
                _hierarchyMap.SeriesMap, 
                _hierarchyMap.ImmediateSeriesDataChildrenMap, 
                parentSeries.Name, 
                out chartData);
        }

        /// <summary>
        /// Attempts to get an ICS Data object given a FDS-Chart series and FDS-Chart data pair, on success
        /// else on failure the result set is null
        /// </summary>
        /// <param name="parentSeries">FDS-Chart series object</param>
        /// <param name="fdsChartData">FDS-Chart data object</param>
        /// <param name="data">ICS Data object, null if lookup failure occurs</param>
        /// <returns>True on success, false on failure</returns>
        public bool TryGetIcsDataFromFdsChartSeriesAndFdsChartData(Series parentSeries, ChartData fdsChartData, out ICS_Data data)
        {
            Contract.Requires(parentSeries != null, "parentSeries != null");
            Contract.Requires(fdsChartData != null, "fdsChartData != null");    
            return TryGetIcsDataFromFdsChartSeriesAndFdsChartData(parentSeries.Name, fdsChartData.Id, out data);
        }

        /// <summary>
        /// Attempts to get an ICS Data object given a FDS-Chart series and FDS-Chart data pair, on success
        /// else on failure the result set is null
        /// </summary>
        /// <param name="parentSeries">FDS-Chart series id</param>
        /// <param name="fdsChartDataId">FDS-Chart Data id</param>
        /// <param name="data">ICS Data object, null if lookup failure occurs</param>
        /// <returns>True on success, false on failure</returns>
        public bool TryGetIcsDataFromFdsChartSeriesAndFdsChartData(string parentSeries, string fdsChartDataId, out ICS_Data data)
        {
            Contract.Requires(parentSeries != null, "parentSeries != null");
            Contract.Requires(fdsChartDataId != null, "fdsChartDataId != null");

            // Set first so that data is null on both early returns.
            data = null;
            Series fdsChartSeries;
            ChartData fdsChartData;

            // Returns false when the series name is not in the hierarchy map. The data id is then
            // never looked up.
            if (!_hierarchyMap.SeriesMap.TryGetValue(parentSeries, out fdsChartSeries))
            {
                return false;
            }

            if (!_hierarchyMap.DataMap.TryGetValue(fdsChartDataId, out fdsChartData))
            {
                return false;
            }

            // The tuple is built from the instances found in the hierarchy maps, so it matches the
            // keys stored by AddFdsChartSeriesToIcsDataMapping. It uses the same series and data
            // instances whenever the name and id resolve the same way.
            var tuple = new SeriesChartDataTuple(fdsChartSeries, fdsChartData);      
            return _fdsChartSeriesAndDataToIcsDataMap.TryGetValue(tuple, out data);
        }


        /// <summary>
        /// Attempts to get ICS data Children objects given an FDS-Chart Series object, on success else on 
        /// failure, the result is false
        /// </summary>
        /// <param name="parentSeries">FDS-Chart parent Series object</param>
        /// <param name="dataChildren">ICS Data children objects</param>
        /// <returns>True, on success else false on failure</returns>
        public bool TryGetIcsDataChildrenFromFdsChartSeries(Series parentSeries, out IEnumerable<ICS_Data> dataChildren)
        {
            Contract.Requires(parentSeries != null, "parentSeries != null");

            ISet<ICS_Data> set;
            bool result = TryGetWithInternalReferenceToObjectByUsingASemanticallySimilarObject(_hierarchyMap.SeriesMap, _fdsChartSeriesToIcsDataMap, parentSeries.Name, out set);
            // The returned enumerable is the live set held in the map, not a copy. Later additions
            // for this series show up through it. When the lookup fails, it is null.
            dataChildren = set;

            return result;
        }

        /// <summary>
        /// Adds an FDS-Chart series, data pair to an ICS Data object
        /// </summary>
        /// <param name="parentSeries">FDS-Chart series object</param>
        /// <param name="corrospondingYDimensionFdsChartData">FDS-Chart data object</param>
        /// <param name="icsDataChild">An ICS Data object</param>
        public void AddFdsChartSeriesToIcsDataMapping(Series parentSeries, ChartData corrospondingYDimensionFdsChartData, ICS_Data icsDataChild)
        {
            Contract.Requires(parentSeries != null, "parentSeries != null");
            Contract.Requires(corrospondingYDimensionFdsChartData != null, "corrospondingYDimensionFdsChartData != null");
            Contract.Requires(icsDataChild != null, "icsDataChild != null");

            Series fdsChartSeriesFdsObject;
            ChartData fdsChartDataFdsObject;

            // Looks up the series again by name instead of using the argument, so every key stored
            // here is the instance held in the hierarchy map. A series that only shares its name
            // with a mapped one still registers under the mapped instance.
            if(!TryGetFdsChartSeriesFromName(parentSeries.Name, out fdsChartSeriesFdsObject))
            {
                // Throws when the series name is not in the hierarchy map. The data pair cannot be
                // keyed then, so nothing is added.
                throw new InvalidOperationException("Unable to get corrosponding FDS-Chart Series object in hierarchy map");
            }

            if(!TryGetFdsChartDataFromName(corrospondingYDimensionFdsChartData.Id, out fdsChartDataFdsObject))
            {
                // Throws before the series set is touched. A pair whose data id is not found
                // therefore adds nothing to either map.
                throw new InvalidOperationException("Unable to get corrosponding FDS-Chart Data object in hierarchy map");
            }

            // Runs before the pair map is added to. If the pair is already present, Dictionary.Add
            // throws, but by then the ICS data object has already joined this series' set. Because
            // that container is a HashSet, adding the same object again leaves the set as it was.
            AddFdsChartSeriesToIcsDataMappingInternal(fdsChartSeriesFdsObject, icsDataChild);

            var tuple = new SeriesChartDataTuple(fdsChartSeriesFdsObject, fdsChartDataFdsObject);

            // Dictionary.Add throws ArgumentException on a duplicate key, so each series and data
            // pair can map to only one ICS data object.
            _fdsChartSeriesAndDataToIcsDataMap.Add(tuple, icsDataChild);
        }

        #region Internal

        /// <summary>
        /// This method simply add the produced ICS data object that an FDS-Chart
        /// series object is associated to
        /// </summary>
        /// <param name="parentSeries">An FDS-Chart series object</param>
        /// <param name="icsDataChild">The ICS data object that the FDS-Chart series object was mapped to</param>
        private void AddFdsChartSeriesToIcsDataMappingInternal(Series parentSeries, ICS_Data icsDataChild)
        {
            // Creates the set on first use. A series gains an entry only once an ICS data object
            // is added for it, and a series with no mapping makes
            // TryGetIcsDataChildrenFromFdsChartSeries return false.
            if (!_fdsChartSeriesToIcsDataMap.TryGetValue(parentSeries, out ISet<ICS_Data> icsDatae))
            {
                icsDatae = new HashSet<ICS_Data>();
                _fdsChartSeriesToIcsDataMap.Add(parentSeries, icsDatae);
            }

            icsDatae.Add(icsDataChild);
        }

        private static bool TryGetWithInternalReferenceToObjectByUsingASemanticallySimilarObject<TTheBasicKeyTypeThatTheInternalReferenceObjectAndTheSemanticallySimilarObjectHaveInCommon, TKey, TResult>(
            IDictionary<TTheBasicKeyTypeThatTheInternalReferenceObjectAndTheSemanticallySimilarObjectHaveInCommon, TKey> theInternalMapThatHasTheMostBasicKeyTypeThatTheInternalReferenceObjectAndTheSemanticallySimilarObjectHaveInCommon,
            IDictionary<TKey, TResult> map,
            TTheBasicKeyTypeThatTheInternalReferenceObjectAndTheSemanticallySimilarObjectHaveInCommon basicKeyThatTheInternalReferenceObjectAndTheSemanticallySimilarObjectHaveInCommon,
            out TResult result)
        {
            // Resolves the caller's key in the hierarchy map first, so the lookup in the second
            // map always uses the instance held there. A caller's object that only shares a name
            // or id with a mapped one therefore still finds its entries. It returns false if
            // either step misses, and then the out value is the default for its type.
            if (theInternalMapThatHasTheMostBasicKeyTypeThatTheInternalReferenceObjectAndTheSemanticallySimilarObjectHaveInCommon.TryGetValue(
                basicKeyThatTheInternalReferenceObjectAndTheSemanticallySimilarObjectHaveInCommon, out TKey internalKey))
            {
                return map.TryGetValue(internalKey, out result);
            }

            result = default(TResult);
            return false;
        }

        /// <summary>
        /// This class comprises a tuple that is designed to identify a single data object relative to a series object, as both
        /// the series and data could share names but would have a uniquely formed ICS object produced from a templatization of an 
        /// FDS-Chart object graph.
        /// </summary>
        private sealed class SeriesChartDataTuple : IEquatable<SeriesChartDataTuple>
        {
            /// <summary>
            /// Constructor
            /// </summary>
            /// <param name="series">Series object</param>
            /// <param name="data">Data object</param>
            public SeriesChartDataTuple(Series series, ChartData data)
            {
                Contract.Requires(series != null, "series != null");
                Contract.Requires(data != null, "data != null");

                Series = series;
                Data = data;
            }

            /// <summary>
            /// Gets the series object 
            /// </summary>
            public Series Series { get; private set; }

            /// <summary>
            /// Gets the data object
            /// </summary>
            public ChartData Data { get; private set; }

            /// <summary>
            /// Indicates whether a specified object is (value based) equal to the
            /// current instance 
            /// </summary>
            /// <param name="obj">Object to perform comparison</param>
            /// <returns>True, if object given is (value bases) contents are equal to
            /// the current instance, otherwise false</returns>
            public override bool Equals(object obj)
            {
                // The "as" cast gives null for any object that is not a SeriesChartDataTuple, and
                // the typed overload returns false for null.
                return Equals(obj as SeriesChartDataTuple);
            }

            /// <summary>
            /// Gets the hash code
            /// </summary>
            /// <returns>The hash code</returns>
            public override int GetHashCode()
            {
                // Combines the hash codes of both members with XOR. Pairs that are equal under
                // Equals therefore hash alike as long as Series and ChartData keep their Equals
                // and GetHashCode consistent. Note that a swapped pair gives the same hash.
                return Series.GetHashCode() ^ Data.GetHashCode();
            }

            /// <summary>
            /// Indicates whether a specified SeriesChartDataTuple is (value based) equal to the
            /// current instance 
            /// </summary>
            /// <param name="other">Object to perform comparison</param>
            /// <returns>True, if object given is (value bases) contents are equal to
            /// the current instance, otherwise false</returns>
            public bool Equals(SeriesChartDataTuple other)
            {
                if (other == null)
                {
                    return false;
                }

                if (ReferenceEquals(this, other))
                {
                    return true;
                }

                // Never true while the class is sealed, since a non-null other can only be a
                // SeriesChartDataTuple here.
                if (GetType() != other.GetType())
                {
                    return false;
                }

                // Uses the static object.Equals, so the comparison follows whatever equality
                // Series and ChartData define. Under plain reference equality, two pairs match
                // only when they hold the same instances.
                return Equals(Series, other.Series) && Equals(Data, other.Data);
            }
        }

        #endregion
    }
}
