using System;
using System.Collections.Generic;
using System.Linq;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.FetcherCache.TickerMetadata;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;
using BelreVo.Platform.Application.ICS.Model.Property;
using BelreVo.Platform.Application.ICS.Utilities;
using BelreVo.Utilities.Atlas;

namespace BelreVo.Platform.Application.ICS.Model
{
    /// <summary>
    /// This is class will be created by a ICS_Series and it will share an ICS_State object for Globalized things
    /// Smart enough to automatically update property window when necessary IE deleting comparison series, or adding one based on the current selection
    /// </summary>
    public class CompSeriesManager : ICompSeriesChildBehavior
    {
        //used to accumulate all copmareseries
        private readonly TickerMetadataCache _tickerMetadataCache;
        /// <summary>
        /// Keyed by comp identifier and kept in insertion order; that order gives a comp's 1-based
        /// number in GetCompSeriesNum and the order GetAllCompInfo and GetComps return.
        /// </summary>
        private OrderedDictionary<string, CompInfo> _compsOnChart =
            new OrderedDictionary<string, CompInfo>();
        /// <summary>
        /// CompInfos taken off the chart, kept so their overrides can be reused by the next comp
        /// added; they are handed out first-in, first-out.
        /// </summary>
        private Queue<CompInfo> _compsOffChart = new Queue<CompInfo>();
        private readonly ICS_Series _parentSeries;

        public CompSeriesManager(ICS_Series parentSeries,
                                 TickerMetadataCache tickerMetadataCache)
        {
            if (parentSeries == null)
                throw new ArgumentNullException("parentSeries");

            _parentSeries = parentSeries;
            _tickerMetadataCache = tickerMetadataCache;
        }

        public int CompCount
        {
            get { return _compsOnChart.Count; }
        }

        public int CompInfoWithDataCount
        {
            // Counts both comps on the chart and queued ones.
            get { return _compsOnChart.Values.Count(e => e.HasData()) + _compsOffChart.Count(e => e.HasData()); }
        }

        public int TotalCompInfoCount
        {
            get { return _compsOnChart.Count + _compsOffChart.Count; }
        }

        public void AddCompInfoToQueue(CompInfo ci)
        {
            if (ci == null)
            {
                throw new ArgumentNullException("ci");
            }
            _compsOffChart.Enqueue(ci);
        }

        private CompInfo GetNextCompInfo()
        {
            CompInfo ci;
            if (_compsOffChart.Count > 0)
            {
                ci = _compsOffChart.Dequeue();
            }
            else if (_compsOnChart.Count > 0)
            {
                // If there's no CompInfos available to reuse but there is one or more
                // on the chart (that are not yet initialized), do a deep clone of the 
                // last comp info on the chart
                ci  = CompInfo.DeepClone(_compsOnChart[_compsOnChart.Count - 1]);

                // Reset our clone's CompSeries (it would point to the same CompSeries as the last CompInfo)
                // and Annotation List
                ci.CompSeries = null;
                ci.AnnotationInfoList.Clear();
                ci.SeriesDrawingDataList.Clear();

                // SeriesAttributes should not need to be cleared as it has already been
                // cloned and they will be overwritten by the initialization process if needed.
                // Otherwise, they don't have any use since informtions (Frequency, for instance)
                // won't be transfer to the CompSeries
            }
            else
            {
                // No comp on or off the chart: start from an empty CompInfo.
                ci = new CompInfo();
            }
            return ci;
        }

        private void AddCompInfo(string compIdentifier, ICS_CompSeries compSeries, CompInfo compInfo)
        {
            compInfo.CompSeries = compSeries;
            _compsOnChart[compIdentifier] = compInfo;
        }

        public virtual IList<ICS_CompSeries> AddComp(IList<string> compIdList, ICS_State state)
        {

            // This will 1.try to retrieve the company name from the cache
            // 2.if it's empty, if it's derived there, cache is empty, 
            //  in the transition the compName is iniatilized to the comp id
            //  I could call CompSeries SetIDName but it will be initializing again
            //  so for this uusal case I just set its compName to empty
            IList<string> compNameList = compIdList.Select(comId => string.Empty).ToList();

            return AddComp(compIdList, state, compNameList);
        }

        /// <summary>
        /// Adds comparison series to the indicated chart.
        /// This function checks all the incoming comp series and initializes with
        /// default settings those that will actually result in a series being added
        /// to the chart.
        /// </summary>
        /// <param name="compIdList">List of tickers/identifiers of comparison that
        /// will be added</param>
        /// <param name="state">State object of the parent series, we will use the services
        /// in it as per the Globalized Series pattern.</param>
        /// <returns>Just the comparison series that were added, which may not contain
        /// all the series corresponding to the identifiers that were passed in if some of
        /// these already existed and we consider duplicates.</returns>
        internal IList<ICS_CompSeries> AddComp(IList<string> compIdList, ICS_State state, IList<string> compNameList)
        {
            if (compIdList == null)
                throw new ArgumentNullException("compIdList");

            if (state == null)
                throw new ArgumentNullException("state");

            if (compNameList == null)
                throw new ArgumentNullException("compNameList");

            // Names are matched to identifiers by index, so the two lists must have the same
            // length.
            if (compIdList.Count != compNameList.Count)
                throw new ArgumentException("compNameList's count does not match compNameList");


            // Capacity is the upper bound. A repeated identifier in compIdList is caught by
            // CompExists, since the first copy is already registered by then.
            Dictionary<string, ICS_CompSeries> compDict = new Dictionary<string, ICS_CompSeries>(compIdList.Count);

            // Add new comparison series that were not in the chart before
            for (int i = 0; i < compIdList.Count; i++)
            {
                string compId = compIdList[i];

                if (CompExists(compId))
                    // skip and don't add duplicates
                    continue;

                string compName = compNameList[i];
                // An empty name marks a request coming from the add-comp path without names. The
                // series is then named after the company and gets its real name in the second
                // loop.
                bool isFromAddCompProperties = compName == string.Empty;

                // Get the next CompInfo object
                CompInfo ci = GetNextCompInfo();

                ICS_CompSeries newCompSeries = ICS_Factories.CreateCompSeriesObject(
                    state,
                    compName,
                    compId,
                    _parentSeries.GetDefaultSeriesInfo(),
                    _parentSeries.Frequency,
                    _parentSeries,
                    ci,
                    EndOfLineLabelsType.None, // Set to none we'll default when the user choose default
                    isFromAddCompProperties
                        ? ICS_Factories.SeriesNameOption.EnsureUniqueName
                        : ICS_Factories.SeriesNameOption.None);

                // The CompInfo is registered before InitDataMode, so the comp already counts as
                // being on the chart while it initializes.
                AddCompInfo(compId, newCompSeries, ci);

                // Initialize with the same data mode as the parent
                newCompSeries.InitDataMode(_parentSeries.GetMode());

                compDict.Add(compId, newCompSeries);
            }

            // Default comparison series that were added
            foreach (var newCompSeriesKvp in compDict)
            {
                var compId = newCompSeriesKvp.Key;
                var compSeries = newCompSeriesKvp.Value;

                var compInfo = _tickerMetadataCache.GetMetadata(compId);

                string compName = compInfo.CompanyName;
                // Falls back to the identifier when the cache has no usable company name, whether
                // empty or the NA marker.
                if (String.IsNullOrEmpty(compName) || compName == NA.NAFromT<string>())
                {
                    compName = compId;
                }
                compSeries.SetIDName(compName);
                compSeries.AddMyselfToChart();
            }

            // Only newly created comps are returned; duplicates are absent, so the count can be
            // lower than compIdList.Count.
            return compDict.Values.ToList();
        }

        /// <summary>
        /// Remove the specified comparison series from the state and optionally
        /// deletes the associated CompInfo objects.
        /// Use `deleteCompInfo` == `true` when you won't be needing the CompInfo objects or
        /// == `false` to preserve the CompInfo overrides and re-apply them in case the CompInfo is
        /// recycled.
        /// </summary>
        /// <param name="compIdList">List of ids of the comparison series to remove.</param>
        /// <param name="state">State object of the parent series, we will use the services
        /// in it as per the Globalized Series pattern.</param>
        /// <param name="deleteCompInfo">If `true` then the CompInfo objects won't be reused, otherwise
        /// they'll be queued so we can re-apply the CompInfo overrides again.</param>
        private IList<ICS_CompSeries> RemoveComp(IList<string> compIdList, ICS_State state, bool deleteCompInfo)
        {
            if (compIdList == null)
                throw new ArgumentNullException("compIdList");

            if (state == null)
                throw new ArgumentNullException("state");

            HashSet<string> compsToRemoveSet = new HashSet<string>(compIdList);

            // find the ids of the series that actually exist, nothing will happen otherwise
            IList<string> existingCompsToRemove =
                (from compId in _compsOnChart.Keys
                    where compsToRemoveSet.Contains(compId)
                    select compId).ToList();

            List<ICS_CompSeries> removedComps = new List<ICS_CompSeries>(existingCompsToRemove.Count);

            // Nothing to remove: return early without touching the property library or raising a
            // removal event.
            if (existingCompsToRemove.Count == 0)
                return removedComps;

            List<ChartAttribute> removedChartAttributes = new List<ChartAttribute>();

            // Decorated comp property values are gathered before any comp is removed, while the
            // parent still holds all of them.
            if (_parentSeries.SupportsSeriesProperty)
            {
                removedChartAttributes.AddRange(state.GetPropertyLibrary().SeriesProperties.GetAllSeriesDecoratedCompPropertyValuesToRemove(_parentSeries));
            }

            PropertyLibrary propLibrary = state.GetPropertyLibrary();

            foreach (var id in existingCompsToRemove)
            {
                // Each id came from _compsOnChart.Keys, so the lookup succeeds. RemoveCompInfo
                // runs after the CompSeries is read because it clears that link.
                ICS_CompSeries comp = _compsOnChart[id].CompSeries;
                comp.RemoveCompDrawingToolsFromChart();

                propLibrary.SeriesProperties.RemoveSeries(comp);
                removedChartAttributes.AddRange(comp.ClearAllAttributesProperties(true));

                RemoveCompInfo(id, deleteCompInfo);

                removedComps.Add(comp);
            }

            // Raised once for the whole batch rather than once per comp.
            propLibrary.RaiseRemovePropertiesFromFdsChart(removedChartAttributes);

            return removedComps;
        }

        /// <summary>
        /// Remove the specified comparison series from the state. Preserve any CompInfo overrides so
        /// it they're recycled the overrides are re-applied.
        /// </summary>
        public IList<ICS_CompSeries> RemoveCompPreserveOverrides(IList<string> compIdList, ICS_State state)
        {
            return RemoveComp(compIdList, state, false);
        }

        /// <summary>
        /// Remove the specified comparison series and delete their associated CompInfo and any overrides
        /// they might have.
        /// </summary>
        public IList<ICS_CompSeries> RemoveCompDeleteOverrides(IList<string> compIdList, ICS_State state)
        {
            return RemoveComp(compIdList, state, true);
        }

        /// <summary>
        /// Remove the a CompInfo
        /// </summary>
        /// <param name="compIdentifier">Ticker/Identifier of the CompInfo to remove</param>
        /// <param name="deleteCompInfo">If `true` the CompInfo will be removed.
        /// Otherwise it will be queued so it can be recycled using it CompInfo overrides
        /// (if any) for re-initialization.</param>
        private void RemoveCompInfo(string compIdentifier, bool deleteCompInfo)
        {
            var ci = _compsOnChart[compIdentifier];

            // Remove the CompInfo from the _compsOnChart
            _compsOnChart.Remove(compIdentifier);

            // When the last comp leaves and the queue is empty, the CompInfo is always kept, even
            // when deleting was asked for. The next comp is then set up from it rather than from a
            // bare new CompInfo.
            if (_compsOnChart.Count == 0 && _compsOffChart.Count == 0)
            {
                // let the next CompSeries initialize itself properly using the default settings
                ci.CompSeries = null;
                _compsOffChart.Enqueue(ci);
            }
            else if (!deleteCompInfo)
            {
                // Add the *previously-on-the-chart* CompInfo to the queue so we can use it later
                ci.CompSeries = null;
                _compsOffChart.Enqueue(ci);
            }
        }

        public bool CompExists(string compIdentifier)
        {
            return _compsOnChart.ContainsKey(compIdentifier);
        }

        public ICS_CompSeries GetComp(string compIdentifier)
        {
            CompInfo compInfo;
            if (!_compsOnChart.TryGetValue(compIdentifier, out compInfo))
            {
                return null;
            }
            return compInfo.CompSeries;
        }

        public IList<ICS_CompSeries> GetComps()
        {
            return _compsOnChart.Values.Select(compInfo => compInfo.CompSeries).ToList();
        }

        public IList<string> GetCompTickers()
        {
            return _compsOnChart.Keys.ToList();
        }

        /// <summary>
        /// This will always return an ordered list of all CompInfos, first the CompInfos that
        /// are actually on the chart followed by those that are not.
        /// </summary>
        /// <returns><see cref="IList{CompInfo}"/>.</returns>
        public IList<CompInfo> GetAllCompInfo()
        {
            // On-chart CompInfos come first, in chart order, then the queue in dequeue order;
            // DeepClone depends on this order.
            return _compsOnChart.Values.Concat(_compsOffChart).ToList();
        }

        /// <summary>
        /// Performs the action for all comps on the chart that use default settings.
        /// </summary>
        /// <param name="a">the action that takes a CompSeries as argument.</param>
        private void IterateDefaultedComps(Action<ICS_CompSeries> a)
        {
            var comps = GetDefaultedCompsEnumerator();
            // Only comps still using defaults follow these parent changes; comps with their own
            // settings keep them.
            foreach (CompInfo compInfo in comps)
            {
                a(compInfo.CompSeries);
            }
        }

        /// <summary>
        /// Performs the action for all comps on the chart that use default settings
        /// and returns the comps the action was performed on.
        /// </summary>
        /// <param name="a">the action that takes a CompSeries as argument.</param>
        private IEnumerable<ICS_Series> IterateAndReturnDefaultedComps(Action<ICS_CompSeries> a)
        {
            var comps = GetDefaultedCompsEnumerator();
            var returnList = new List<ICS_Series>();
            foreach (CompInfo compInfo in comps)
            {
                a(compInfo.CompSeries);
                returnList.Add(compInfo.CompSeries);
            }
            return returnList;
        }

        private IEnumerable<CompInfo> GetDefaultedCompsEnumerator()
        {
            return _compsOnChart.Values.Where(compInfo => compInfo.HasDefaultSettings);
        }

        /// <summary>
        /// Performs the action for all comps as described by the action
        /// </summary>
        /// <param name="a">the action that takes a CompSeries as argument.</param>
        private void IterateAllComps(Action<ICS_CompSeries> a)
        {
            // Unlike the defaulted variants, these changes reach every comp on the chart,
            // overrides or not.
            foreach (CompInfo compInfo in _compsOnChart.Values)
            {
                a(compInfo.CompSeries);
            }
        }

        public int GetCompSeriesNum(ICS_CompSeries compSeries)
        {
            string id = compSeries.Ticker;
            int compInfoIndex = _compsOnChart.IndexOfKey(id);

            if (compInfoIndex < 0)
                return -1;

            // We found a CompInfo with the given CompSeries ticker we need to check
            // if it is ours we just care about the case where it isn't ours
            if (_compsOnChart[compInfoIndex].CompSeries != compSeries)
                return -1;

            //only dealing with ones on chart
            return compInfoIndex + 1;
        }

        #region settors and getters
        public void SetAxisFromParent(int axis, bool axisSelected, bool fromTemplate)
        {
            IterateDefaultedComps((c) => { c.SetAxisFromParent(axis, axisSelected, fromTemplate); });
        }

        public void ChangeDrawStyleFromParent(IcsDrawStyle drawStyle)
        {
            IterateDefaultedComps((c) => { c.ChangeDrawStyleFromParent(drawStyle); });
        }

        public IEnumerable<ICS_Series> ChangeUserAttributeFromParent(String attrName, String attrValue)
        {
            return IterateAndReturnDefaultedComps((c) => { c.ChangeUserAttributeFromParent(attrName, attrValue); });
        }

        public void SetCurrencyFromParent(CurrencyInfo currencyCode)
        {
            IterateDefaultedComps((c) => { c.SetCurrencyFromParent(currencyCode); });
        }

        public void SetCompositeWeightingFromParent(CompositeWeightingOptions compWeighting)
        {
            IterateAllComps((c) => { c.SetCompositeWeightingFromParent(compWeighting); });
        }

        public void SetLabelFormatFromParent(String labelFormat)
        {
            IterateDefaultedComps((c) => { c.SetLabelFormatFromParent(labelFormat); });
        }

        public void SetCompositeReturnsFromParent(CompositeReturnsOptions compReturns)
        {
            IterateAllComps((c) => { c.SetCompositeReturnsFromParent(compReturns); });
        }

        public void SetEndOfLineLabelsFromParent(EndOfLineLabelsType type)
        {
            IterateDefaultedComps((c) => { c.SetEndOfLineLabelsFromParent(type); });
        }

        public void DefaultCurrencyFromParent()
        {
            IterateDefaultedComps((c) => { c.DefaultCurrency(); });
        }

        public void UpdateIndividualFrequencyFromParent(FrequencySetting newFreq)
        {
            IterateDefaultedComps((c) => { c.UpdateIndividualFrequencyFromParent(newFreq); });
        }

        public void SetHideFromParent(bool value)
        {
            IterateDefaultedComps((c) => { c.SetHideFromParent(value); });
        }

        public void IndexFromParent(String plotName, bool forTemplate = false)
        {
            IterateAllComps((c) => { c.IndexFromParent(plotName, forTemplate); });
        }

        public void RelativeFromParent(String plotName, bool forTemplate = false)
        {
            IterateAllComps((c) => { c.RelativeFromParent(plotName, forTemplate); });
        }

        public void AbsoluteFromParent(bool forTemplate = false)
        {
            IterateAllComps((c) => { c.AbsoluteFromParent(forTemplate); });
        }

        public void HideFromParent()
        {
            IterateAllComps((c) => { c.HideFromParent(); });
        }

        public void SetStartDateFromParent(ContextRelativeDate newStartDate)
        {
            IterateAllComps((c) => { c.SetStartDateFromParent(newStartDate); });
        }

        public void SetEndDateFromParent(ContextRelativeDate newEndDate)
        {
            IterateAllComps((c) => { c.SetEndDateFromParent(newEndDate); });
        }

        public void UpdateRelativeInfoFromParent()
        {
            IterateAllComps((c) => { c.UpdateRelativeInfoFromParent(); });
        }

        public void RequestUpdate(bool updateChildren, DataRequestGroup fqlRequests)
        {
            IterateAllComps((c) => { c.RequestUpdate(updateChildren, fqlRequests); });
        }

        public void ProcessUpdate(bool updateChildren, DataRequestGroup fqlRequests)
        {
            IterateAllComps((c) => { c.ProcessUpdate(updateChildren, fqlRequests); });
        }
       
        #endregion settors and getters

        public static CompSeriesManager DeepClone(ICS_State state, ICS_Series primarySeries, CompSeriesManager orig)
        {
            CompSeriesManager csm = new CompSeriesManager(primarySeries, state.ServiceProvider.GetServiceOrThrow<TickerMetadataCache>());
            // Snapshots the current comp infos so that we can initialize them with the proper defaults when we paste:
            // 1. If a comp is copied from one chart to another, its CompInfo might have the same identifier (for example, MSFT-US), but their defaults
            //    might be different because they live in different charts. Because of this, we can't simply clone the CompSeries.
            // 2. When a Comp doesn't have explicit settings and we use defaults, we don't clone the settings. For example, if you
            //    copy a comp that only has Name and Style overrides from its defauts, the rest of its settings (like LineColor or LineThickness,
            //    would use the default settings for this new chart, because the pasting process will set the Default attribute which will make all other
            //    settings undergo the defaulting process for this comparison series. That's the whole reason we snapshot the CompInfo, so that
            //    even if the settings are gone they end up being set since the snapshot has all the settings we need regardless of what we don't individually clone.
            //    The CompInfo is only going to contain the overrides..
            foreach (CompInfo origCompInfo in orig.GetAllCompInfo())
            {
                // Every CompInfo, on or off the chart, is queued so that AddComp below pulls them
                // back in the same order. The on-chart ones come first, so each new comp reuses
                // the CompInfo of the original at the same position.
                CompInfo clonedCompInfo = CompInfo.DeepClone(origCompInfo);

                // The clone must not point at the original chart's CompSeries; AddComp attaches
                // the new one.
                clonedCompInfo.CompSeries = null;

                // The label is dropped from the snapshot so the pasted comp gets its label again
                // on the destination chart instead of carrying the old one.
                if (clonedCompInfo.SeriesAttributes.ContainsKey("Label"))
                {
                    clonedCompInfo.SeriesAttributes.Remove("Label");
                }
                
                csm.AddCompInfoToQueue(clonedCompInfo);
            }

            IList<ICS_CompSeries> origComps = orig.GetComps();
            IList<string> origCompNames = origComps.Select(originalComp => originalComp.Name).ToList();
            // Original display names are passed so each new comp keeps its name; a non-empty name
            // makes AddComp use UserSpecifiedName instead of the company name.
            IList<ICS_CompSeries> newCompSeries = csm.AddComp(orig.GetCompTickers(), state, origCompNames); 


            // AddComp skips identifiers already present, so a mismatch here means the clone did
            // not reproduce every comp; the index-by-index colour copy below relies on both lists
            // lining up.
            if (origComps.Count != newCompSeries.Count)
                throw new Exception("DeepClone must create the same number of new Comparison Series as old Comparison Series");

            for (int i = 0; i < origComps.Count; i++)
            {
                newCompSeries[i].SetSeriesAutoColorIndex(origComps[i].GetSeriesAutoColorIndex());
            }

            return csm;
        }

    }

}
