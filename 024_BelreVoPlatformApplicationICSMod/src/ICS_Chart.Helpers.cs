/*
 * Builds series groups from a parsed definition and attaches them to a plot, and provides name
 * lookups for data, series, plots and generic objects. It also handles frequency bookkeeping,
 * user-attribute changes including checkpoint replay, template data mapping, property formula
 * resolution, and adding or removing stats text in the legend. Several methods share one pattern:
 * they collect requests into a DataRequestGroup, call _state.DataFetcher.Execute on it once, and
 * only then process results, so every request must be added before Execute and every result read
 * after it. _icsDataObjects is the chart-wide list of data objects: AddSeriesGroup,
 * RequestAddSLSeriesHelper and ReplaceSeries fill it, and GetData and GetDataMapping read it.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Text.RegularExpressions;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Core.LoggerExtensions;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.ChartTypeBehavior;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;
using BelreVo.Platform.Application.ICS.Model.Axis;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects;
using BelreVo.Platform.Application.ICS.Model.ChartTypes;
using BelreVo.Platform.Application.ICS.Model.Documents;
using BelreVo.Platform.Application.ICS.Model.Drawings;
using BelreVo.Platform.Application.ICS.Model.Property;
using BelreVo.Platform.Application.ICS.Model.Property.Definition;
using BelreVo.Platform.Application.ICS.Model.TechnicalParameters;
using GalaSoft.MvvmLight.Messaging;
using ActionFlags = BelreVo.Interop.WelleDorUnicode.ActionFlags;
using ChildFlags = BelreVo.Interop.WelleDorUnicode.ChildFlags;
using SetFlags = BelreVo.Interop.WelleDorUnicode.SetFlags;

namespace BelreVo.Platform.Application.ICS.Model
{
    public abstract partial class ICS_Chart : ICS_Object, ISingleDimensionAttributes
    {
        // Chart helper functions

        protected virtual ICS_SeriesGroup AddSeriesGroup(SeriesGroup sg, String plotName, IList<string> extraAttrs, int seriesNum)
        {
            // Works in two passes around a single fetch. The first pass creates, registers and
            // queues requests for every series in sg; the second reads the results and sets
            // labels, axes and chart children. All requests go into dataMgr so one Execute serves
            // the whole group. Returns null when the plot can't be found or a technical parameter
            // check fails; a failing check on a later series returns after earlier series were
            // already added to the chart and plot.
            var dataMgr = new DataRequestGroup();
            var messenger = _state.ServiceProvider.GetServiceOrThrow<IMessenger>(); 

            // Find the plot that we will add all these series to.
            var actualPlotName = plotName;
            ICS_Plot plotForSeriesGroup = null;

            // A name containing SERIES is treated as a series name, and the series' parent plot
            // becomes the target. From here on actualPlotName holds that plot's own name, so later
            // plot-name lookups and chart calls use the plot name rather than the series name.
            if (plotName.Contains("SERIES"))
            {
                plotForSeriesGroup = GetParentPlot(plotName);

                if (plotForSeriesGroup == null)
                {
                    return null;
                }

                actualPlotName = plotForSeriesGroup.Name;
            }
            else
            {
                // The bool result is ignored here because the null check just below covers a
                // failed lookup for both branches.
                TryGetPlot(actualPlotName, out plotForSeriesGroup);
            }

            if (plotForSeriesGroup == null)
            {
                return null;
            }

            // Only a trailing "Group" is removed: an id of "PriceGroup" becomes "Price", while
            // "GroupPrice" is left unchanged.
            var newSeriesGroupId = Regex.Replace(sg.getSeriesId(), "Group$", "");

            if (!sg.SeriesBehaviorGroup.TechnicalParameters.CheckTechnicalParameters(StateWrapper, messenger, Log, sg.getSeriesId()))
            {
                return null;
            }

            var seriesGroupFromIcsFile = new ICS_SeriesGroup(newSeriesGroupId, new GroupTechnicalParameterManager(sg.SeriesBehaviorGroup.TechnicalParameters, StateWrapper));

            // Every created series is added to the group object, but only multi-series groups set
            // the SeriesGroup back-reference on each series.
            bool doSeriesGroup = sg.hasMultipleSeries();
            var seriesToExtraAttrs = new Dictionary<ICS_Series, List<string>>();

            // This is true when the chart has no series at all, or when the target is PLOT000 and
            // every slot in its Series list is null. For [null, null] the loop checks index 1,
            // then index 0, reaches 0 and sets true. For [s, null] it breaks at index 0 and the
            // value stays false. An empty list never enters the loop and also stays false.
            var isFirstSeries = false;
            if (SeriesObjects.Count == 0)
            {
                isFirstSeries = true;
            }
            else if ("PLOT000" == actualPlotName)
            {
                var priorSeries = plotForSeriesGroup.Series;

                var currentIndex = priorSeries.Count;
                while (currentIndex > 0)
                {
                    if (priorSeries[--currentIndex] != null)
                    {
                        break;
                    }

                    if (currentIndex == 0)
                    {
                        isFirstSeries = true;
                    }
                }
            }

            // All series additions happen inside this scope; RaiseSeriesCollectionUpdated is only
            // called after the scope is disposed.
            using (plotForSeriesGroup.GetBatchSeriesCollectionChangeScopeGuard())
            {
                foreach (var seriesInfo in sg.Series)
                {
                    var attrs = seriesInfo.getArgs();
                    // This is recomputed for each series because the else branch further down may
                    // lower the smallest frequency while the loop runs.
                    var minFreq = _state.GetSmallestFrequency();
                    if (minFreq == FrequencySetting.Automatic)
                    {
                        minFreq = _state.GetAutomaticFrequency();
                    }

                    if (!seriesInfo.Behavior.TechnicalParameter.CheckTechnicalParameters(StateWrapper, messenger, Log, seriesInfo.getSeriesId()))
                    {
                        return null;
                    }

                    // The factory may return null; such a series is skipped without aborting the
                    // group.
                    var newSeries = ICS_Factories.CreateSeriesObject(_state, seriesInfo, "", attrs, null, "", true, null, XAxis);

                    if (newSeries != null)
                    {
                        seriesGroupFromIcsFile.Add(newSeries);
                        if (doSeriesGroup)
                        {
                            newSeries.SeriesGroup = seriesGroupFromIcsFile;
                        }

                        // Copying gives each series its own list, so the caller's extraAttrs is
                        // never modified by the additions below.
                        List<string> cumulativeExtraAttrList = (extraAttrs == null ? new List<string>() : new List<string>(extraAttrs));


                        // seriesInfo holds all the attributes for this series; sort through them so only the user/data items are given to the series
                        // whereas the momentary attributes that were only used to create this series are kept separate
                        // Keep in mind that seriesInfo will be preserved in the state file, with its full attribute list, so with sufficient information
                        // reloading will always produce the same chart
                        foreach (var ai in attrs)
                        {
                            var nameValuePair = Attributes.GetAttrAsPair(ai);
                            if (!SeriesAttributeHelper.IsAttributeBannedFromAttributesManager(newSeries, nameValuePair.Key))
                            {
                                cumulativeExtraAttrList.Add(ai);
                            }
                        }

                        // A caller-supplied seriesNum gives every series in the group the same
                        // color index. Otherwise each series asks the target plot for its next
                        // number.
                        if (seriesNum > -1)
                        {
                            newSeries.SetSeriesAutoColorIndex(seriesNum);
                        }
                        else
                        {
                            var nextSeriesNumberInt = newSeries.GetNextSeriesNumber(actualPlotName);
                            newSeries.SetSeriesAutoColorIndex(nextSeriesNumberInt);
                        }

                        // This list is kept per series so the second pass can scan it for an
                        // OnYAxis setting.
                        seriesToExtraAttrs.Add(newSeries, cumulativeExtraAttrList);
                        // Build attributes come from the series' own args, and user attributes
                        // come from the filtered list gathered above.
                        foreach (var attr in newSeries.GetArgs())
                        {
                            newSeries.ObjectAttributes.ChangeBuildAttribute(attr);
                        }

                        foreach (var attr in cumulativeExtraAttrList)
                        {
                            newSeries.ObjectAttributes.ChangeUserAttribute(attr);
                        }

                        // The series is registered with the chart before it becomes a child of the
                        // plot.
                        AddSeries(newSeries);
                        plotForSeriesGroup.AddChild(newSeries);

                        var seriesFrequency = newSeries.Frequency;
                        if (seriesFrequency == FrequencySetting.Automatic)
                        {
                            seriesFrequency = _state.GetAutomaticFrequency();
                        }

                        UpdateSeriesBeforeRequestForFetch(newSeries, plotForSeriesGroup);

                        // DataExists stops a data object shared with an earlier series from being
                        // listed twice in _icsDataObjects.
                        foreach (var data in newSeries.DataGroup.DataSet)
                        {
                            if (data != null && !DataExists(data))
                            {
                                _icsDataObjects.Add(data);
                            }
                        }

                        // A series at or above the current smallest frequency queues only its own
                        // request. A lower frequency first becomes the new smallest frequency, and
                        // then the whole chart queues its request into the same dataMgr.
                        if (seriesFrequency.IsGreaterThanOrEqualTo(minFreq))
                        {
                            newSeries.RequestUpdate(true, dataMgr);
                        }
                        else
                        {
                            _state.SetSmallestFrequency(seriesFrequency);
                            RequestUpdate(true, dataMgr);
                        }

                        // The label is first set to the raw FQL text. After Execute, the second
                        // pass replaces it with the fetched result when that result is a non-empty
                        // string.
                        if (!seriesInfo.NeedsTicker)
                        {
                            // label request 
                            string realLabel = seriesInfo.getLabelFQLString();
                            if (!String.IsNullOrEmpty(realLabel))
                            {
                                dataMgr.AddRequest(new FqlRequest("", realLabel));
                                newSeries.UpdateLabel(realLabel);
                            }
                        }

                        // The attribute list filled by SetFdsStats is local and is discarded here.
                        if (StatsDisplayMode == StatsDisplayType.FirstSeries)
                        {
                            var localFdsStatsAttribute = new List<ChartAttribute>();
                            newSeries.SetFdsStats(ref localFdsStatsAttribute);
                        }
                    }
                }

                // The setting starts as true, so it stays true unless TryGetBool overwrites it
                // from state.
                var doEndOfLineLabels = true;
                _state.StateImpl.TryGetBool("ICS$SNAP_TO_SERIES_SETTING", ref doEndOfLineLabels);

                if (isFirstSeries && doEndOfLineLabels)
                {
                    DoCrosshairSnapSeriesNaming();
                }

                // The chart's attribute-property requests join the same group before the single
                // Execute; ProcessAttributePropsUpdate reads them at the end.
                RequestAttributePropertyUpdate(dataMgr, true);

                // Everything queued above is resolved by this one call, and everything below only
                // reads results from dataMgr.
                _state.DataFetcher.Execute(dataMgr);

                foreach (var series in seriesGroupFromIcsFile.Series)
                {
                    var defaultSerInfo = series.GetDefaultSeriesInfo();

                    if (!defaultSerInfo.NeedsTicker)
                    {
                        // label request 
                        string realLabel = defaultSerInfo.getLabelFQLString();
                        if (!String.IsNullOrEmpty(realLabel))
                        {
                            // The lookup uses an FqlRequest built the same way as the queued one.
                            // The first result element is used only if it is a string; otherwise
                            // the label keeps its FQL text.
                            var newLabel = dataMgr.GetResult(new FqlRequest("", realLabel)).FirstOrDefault() as String ?? String.Empty;
                            if (!String.IsNullOrEmpty(newLabel))
                            {
                                series.UpdateLabel(newLabel);
                            }
                        }
                    }

                    // The request-phase comparison is repeated here to choose between series-level
                    // and chart-level processing. The smallest frequency may have been lowered by
                    // later series in the first pass.
                    var serFreq = series.Frequency;
                    if (serFreq == FrequencySetting.Automatic) { serFreq = _state.GetAutomaticFrequency(); }
                    var freqToCheck = _state.GetSmallestFrequency();
                    if (freqToCheck == FrequencySetting.Automatic)
                    {
                        freqToCheck = _state.GetAutomaticFrequency();
                    }

                    if (serFreq.IsGreaterThanOrEqualTo(freqToCheck))
                    {
                        series.ProcessUpdate(true, dataMgr);
                    }
                    else
                    {
                        _state.SetSmallestFrequency(serFreq);
                        ProcessUpdate(true, dataMgr);
                    }

                    // set the axis
                    bool needsAxes = false;

                    // The first attribute containing OnYAxis decides the axis. With "OnYAxis=Y"
                    // the series goes on axis 1, and with "OnYAxis=Y3" Substring(1) gives "3", so
                    // it goes on axis 3. An empty value or one that doesn't parse sets no axis but
                    // still marks needsAxes, which skips automatic determination.
                    foreach (var eachSeriesAttr in seriesToExtraAttrs[series])
                    {
                        if (!eachSeriesAttr.Contains("OnYAxis"))
                        {
                            continue;
                        }

                        var kvPair = eachSeriesAttr;
                        var index = kvPair.IndexOf("=");

                        if (index != -1 && index != (kvPair.Length - 1))
                        {
                            var axStr = kvPair.Substring(index + 1);
                            if (axStr.Equals("Y"))
                            {
                                series.SetAxis(1, false, true);
                            }
                            else
                            {
                                int odxInt;
                                if (int.TryParse(axStr.Substring(1), out odxInt))
                                {
                                    series.SetAxis(odxInt, false, true);
                                }
                            }
                        }

                        needsAxes = true;

                        break;
                    }

                    // Without an explicit OnYAxis attribute, the plot chooses the axis for the
                    // series.
                    if (!needsAxes)
                    {
                        if (plotForSeriesGroup != null)
                        {
                            plotForSeriesGroup.DoAxisDetermination(series);
                        }
                        else
                        {
                            return null;
                        }
                    }

                    // Once the series is on the chart, the plot's user attributes are pushed as a
                    // batch and the series is attached under the plot's name.
                    series.AddMyselfToChart();
                    _state.GetChart().SetAttributes(actualPlotName, SetFlags.SET_NO_FLAGS | SetFlags.SET_BATCH_FLAG, plotForSeriesGroup.ObjectAttributes.GetUserAttributes());
                    _state.GetChart().SetChild(actualPlotName, series.Name, ChildFlags.CHILD_NO_FLAGS);
                    AddCompToSeries(series, IDManager.NonPrimaryGraphedIdentifiers.ToList());
                }

                ProcessAttributePropsUpdate(dataMgr, true);
                _state.GetStyleset().UpdateCrosshairsTooltip();
            }

            RaiseSeriesCollectionUpdated();
            return seriesGroupFromIcsFile;
        }

        /// <summary>
        /// Uses an ordinal, case-sensitive comparison and matches if either the X or the Y
        /// dimension has the name.
        /// </summary>
        private static bool CompareDataName(ICS_Data data, string name)
        {
            return (data.Y.Name.Equals(name, StringComparison.Ordinal)
                || data.X.Name.Equals(name, StringComparison.Ordinal));
        }

        /// <summary>
        /// Returns true when any dimension name of dataB matches either dimension name of dataA.
        /// </summary>
        private static bool CompareTwoDataNames(ICS_Data dataA, ICS_Data dataB)
        {
            return (CompareDataName(dataA, dataB.X.Name)
                || CompareDataName(dataA, dataB.Y.Name));
        }

        /// <summary>
        /// Gets the ICS_Data with the specified Name in this Chart
        /// </summary>
        public ICS_Data GetData(string name)
        {
            // The chart-level list is searched first. Only when it has no match are data objects
            // found under each plot's children searched, plot by plot, and the first match wins.
            var dataObj = _icsDataObjects.FirstOrDefault(d => CompareDataName(d, name));

            if (dataObj != null)
            {
                return dataObj;
            }

            // try it with composites
            foreach (var plot in Plots)
            {
                dataObj = plot.GetAllChildrenObjects().OfType<ICS_Data>().FirstOrDefault(icsData => CompareDataName(icsData, name));

                if (dataObj != null)
                {
                    return dataObj;
                }
            }

            return null;
        }

        /// <summary>
        /// Helper to find a series index by name
        /// </summary>
        protected bool GetSeriesIndex(string name, ref int index)
        {
            // Linear search where the first name match wins. On a miss, index is left at whatever
            // value the caller passed in.
            for (int pseudoKeyPointIndex = 0; pseudoKeyPointIndex < SeriesObjects.Count; pseudoKeyPointIndex++)
            {
                if (SeriesObjects[pseudoKeyPointIndex].Name == name)
                {
                    index = pseudoKeyPointIndex;
                    return true;
                }
            }
            // object not found
            return false;
        }

        /// <summary>
        /// Helper to find a plot index by name
        /// </summary>
        protected int GetPlotIndex(string name)
        {
            // Linear search with exact string equality; -1 means no plot has the name.
            var totalPlots = Plots.Count;
            for (int plotNum = 0; plotNum < totalPlots; plotNum++)
            {
                if (Plots[plotNum].Name == name)
                {
                    return plotNum;
                }
            }
            // plot not found
            return -1;
        }

        internal virtual ICS_Series RequestAddSLSeriesHelper(String plotName, String FqlCode, FrequencySetting freq, String label, bool needsTicker, bool supportsFiscal, CurrencyInfo currency, IXAxis xAxis, EndOfLineLabelsType endOfLineLabels = EndOfLineLabelsType.None)
        {
            ICS_Plot plotWithSeries;
            // Unlike AddSeriesGroup, which returns null, an unknown plot name throws here.
            if (!TryGetPlot(plotName, out plotWithSeries))
            {
                throw new ArgumentException("Plot: " + plotName + " not a valid plot.");
            }

            ICS_Series sl = ICS_Factories.CreateSLSeriesObject(_state, "", FqlCode, freq, needsTicker, label, supportsFiscal, xAxis, endOfLineLabels);
            sl.LabelFormatString = Util.GetLabelString(label, needsTicker);

            sl.ObjectAttributes.ChangeUserAttribute("Label", sl.Label);
            sl.DescriptionFormatString = label;
            sl.SetCurrency(currency);

            // The series is added to the chart and plot and its data registered, but this helper
            // queues no data requests and does not call AddMyselfToChart.
            AddSeries(sl);

            int nextSeriesNumberInt = sl.GetNextSeriesNumber(plotName);
            sl.SetSeriesAutoColorIndex(nextSeriesNumberInt);

            plotWithSeries.AddChild(sl);

            // Same duplicate guard as AddSeriesGroup, so data already listed is not added again.
            foreach (ICS_Data data in sl.DataGroup.DataSet)
            {
                if (data != null && !DataExists(data))
                {
                    _icsDataObjects.Add(data);
                }
            }

            return sl;
        }

        /// <summary>
        /// Series on Automatic are switched to ChartFrequency, and then the chart itself is set to
        /// Automatic; series with an explicit frequency are left unchanged. Only primary series in
        /// each plot are visited.
        /// </summary>
        protected void UpgradeChartToHaveChartFrequency()
        {
            foreach (var plot in Plots)
            {
                foreach (var series in plot.GetPrimarySeriesList())
                {
                    if (series.Frequency == FrequencySetting.Automatic)
                    {
                        series.Frequency = FrequencySetting.ChartFrequency;
                    }
                }
            }

            Frequency = FrequencySetting.Automatic;
        }

        protected void ClearAllAxes()
        {
            // Series for which GetAxisSelectionType returns true keep their axis; every other
            // series has its axis cleared.
            foreach (var series in SeriesObjects)
            {
                if (!series.GetAxisSelectionType())
                {
                    series.ClearAxis();
                }
            }
        }

        internal void SizePlots()
        {
            // Any SizePlotsType other than the two explicit cases falls through to sizing by plot
            // count.
            var Sizer = new PlotCollectionSizer(Plots, _isZoomPlotSelector, _state.GetChart());

            switch(ChartTypeBehavior.SizePlotsType)
            {
                case SizePlotType.EquallySizePlots:
                    Sizer.SizeAllPlotsEqually();
                    break;
                case SizePlotType.TopSizePlot65:
                    Sizer.TopSizePlot65();
                    break;
                case SizePlotType.Default:
                default:
                    Sizer.SizePlotsBasedOnPlotCount();
                    break;
            }
        }

        /// <summary>
        /// The method called to size the plots equally.
        /// </summary>
        public void SizePlotsEqually()
        {
            // Unlike SizePlots, this always sizes plots equally, whatever the chart type, and
            // raises a refresh event afterwards.
            var Sizer = new PlotCollectionSizer(Plots, _isZoomPlotSelector, _state.GetChart());

            Sizer.SizeAllPlotsEqually();
            RaiseChartEvent(new RefreshALVATECChart());
        }

        #region ID Accessors 

        /// <summary>
        /// Both lock accessors below read and write through this property directly, so it must be
        /// assigned before they are called.
        /// </summary>
        public BaseChartIdentifierManager IDManager { get; protected set; }
        
        /// <summary>
        /// Gets the current lock state
        /// </summary>
        /// <returns>lock state</returns>
        public bool GetIsIdentifierLocked()
        {
            return IDManager.IsIdLocked;
        }

        /// <summary>
        /// Sets the current lock state
        /// </summary>
        public void SetIsIdentifierLocked(bool isIdLocked)
        {
            IDManager.IsIdLocked = isIdLocked;
        }

        #endregion

        #region legacy template help

        protected void ClearChartVariables()
        {
            // Clears these template variables from state, and then replaces the object-scoped
            // variable map with an empty dictionary.
            string[] varsToClear =
            {
                "varBENCHMARK_TICKER",
                "varCOMPARE_TO_TICKERS",
                "varDEFAULT_SAVE",
                "varDEFAULT_TICKER",
                "varED",
                "varINDEX_DATE",
                "varINDEX_DATE_RADIO",
                "varINDEX_TICKER",
                "varINDEX_VALUE",
                "varREL_VAL",
                "varREL_BM_NAME",
                "varREL_BM",
                "varDATAMODE",
                "varINDEX_VALUE_RADIO",
                "varREL_CALC_RADIO",
                "varREL_PASS_ID",
                "varSD",
                "varZOOM_ED",
                "varZOOM_SD",
                "varFRQ",
                "varPERIOD_NAME",
                "varID",
                "varREL_BM",
                "varID_NAME",
                "varREL_BM_NAME"
            };
            _state.ClearVariables(varsToClear);

            _state.SetObjectScopedVaribles(new Dictionary<string, string>());
        }

        internal void SetVariables(IEnumerable<KeyValuePair<string, string>> vars)
        {
            // Each pair is written as a global variable in enumeration order.
            foreach (var kvp in vars)
            {
                _state.SetGlobalVariable(kvp.Key, kvp.Value);
            }
        }
        #endregion

        protected void CheckSmallestFrequency()
        {
            // Starts from Automatic and keeps whichever candidate IsLessThan ranks lower. A series
            // on Automatic offers the chart's automatic frequency; if that doesn't win, its own
            // Automatic value is compared by the second check. With no series, Automatic is
            // stored.
            var finalFrequencySetting = FrequencySetting.Automatic;
            var chartFreq = _state.GetAutomaticFrequency();

            foreach (var series in SeriesObjects)
            {
                if ((FrequencySetting.Automatic == series.Frequency) && chartFreq.IsLessThan(finalFrequencySetting))
                {
                    finalFrequencySetting = chartFreq;
                    continue;
                }

                if (series.Frequency.IsLessThan(finalFrequencySetting))
                {
                    finalFrequencySetting = series.Frequency;
                }
            }

            _state.SetSmallestFrequency(finalFrequencySetting);
        }

        /// <summary>
        /// Implements setattr.
        /// </summary>
        private void ChangeUserAttribute(string objectName, string key, string value)
        {
            // An unknown name returns silently. The chart itself is reached through GetObject's
            // empty-name case and takes the ISingleDimensionAttributes branch. Only an object
            // matching none of the three branches throws.
            var obj = GetObject(objectName);
            
            if (obj == null)
            {
                return;
            }

            // Series are tested before the generic interface so that explicitly modeled attributes
            // reach their dedicated handler.
            var series = obj as ICS_Series;

            if (series != null)
            {
                if (!SeriesAttributeHelper.TryDispatchExplicitlyModeledUnmanagedAttribute(series, key, value))
                {
                    series.ObjectAttributes.ChangeUserAttribute(key, value);
                }

                return;
            }

            var attributeTarget = obj as ISingleDimensionAttributes;

            if (attributeTarget != null)
            {
                attributeTarget.ObjectAttributes.ChangeUserAttribute(key, value);
                return;
            }

            // A data object is found by either dimension name, so objectName decides whether X or
            // Y receives the attribute; a name matching neither changes nothing.
            var data = obj as ICS_Data;
            if (data != null)
            {
                if (objectName.Equals(data.X.Name, StringComparison.Ordinal))
                {
                    data.X.ObjectAttributes.ChangeUserAttribute(key, value);
                    return;
                }

                if (objectName.Equals(data.Y.Name, StringComparison.Ordinal))
                {
                    data.Y.ObjectAttributes.ChangeUserAttribute(key, value);
                }

                return;
            }

            Log.CreateExceptionAndThrow<InvalidOperationException>("Unable to get ICS_Object", s => new InvalidOperationException(s));
        }

        /// <summary>
        /// Applies attribute name and value changes from a chart state checkpoint parser
        /// </summary>
        public void ApplyChangesFromCheckPoint(ChartStateCheckpointParser cscp)
        {
            // Each object found by name has all its attributes applied. Its property update is
            // queued once if at least one attribute changed, and objects not found are skipped.
            // One Execute then serves every queued object before each one processes its results
            // and the chart refreshes.
            var fqlRequests = new DataRequestGroup();
            var objs = new List<ICS_Object>();
            cscp.IterateObjects(obj =>
            {
                bool attrChanged = false;
                var ob = GetObject(obj.name);
                if (ob != null)
                {
                    ChartStateCheckpointParser.IterateAttributes(obj, attr =>
                    {
                        ChangeUserAttribute(obj.name, attr.name, attr.newValue);
                        attrChanged = true;
                    });

                    if (attrChanged)
                    {
                        ob.RequestAttributePropsUpdate(fqlRequests, false);
                        objs.Add(ob);
                    }
                }
            });

            _state.DataFetcher.Execute(fqlRequests);

            foreach (var ob in objs)
            {
                ob.ProcessAttributePropsUpdate(fqlRequests, false);
            }

            RaiseChartEvent(new RefreshALVATECChart());
        }
        
        /// <summary>
        /// Implements ob_get_name/ob_get_handle except the handle is just a reference.
        /// </summary>
        [Obsolete]
        private ICS_Object GetObject(string name)
        {
            // Lookup order is data, then series, then plot, so a data dimension sharing a name
            // with a series is returned instead of the series. An empty name or "FDSChart"
            // resolves to the chart.
            if (string.IsNullOrEmpty(name) || (name == "FDSChart"))
            {
                return this;
            }

            var data = GetData(name);
            if (data != null)
            {
                return data;
            }

            var series = GetSeries(name);
            if (series != null)
            {
                return series;
            }

            var plot = null as ICS_Plot;
            if (TryGetPlot(name, out plot))
            {
                return plot;
            }

            return null;
        }

        /// <summary>
        /// Get the data mapping used by the Template Meta Data
        /// </summary>
        public Dictionary<string, string> GetDataMapping(bool useTransformed = true)
        {
            // For each data object, the X entry is added only when X has a non-empty shortcut
            // name, while the Y entry is always added. useTransformed chooses between transformed
            // FQL and the absolute definition's raw FQL code.
            var varToCodeMap = new Dictionary<string, string>();

            foreach (var data in _icsDataObjects)
            {
                var scopedVariableMap = data.GetScopedVariableMap();

                var dataXName = data.X.GetShortcutName();
                if (dataXName != string.Empty)
                {
                    var fqlX = (useTransformed) ? data.GetTransformedXFqlCode() : data.GetAbsDefinition().FqlDataItem.X.FqlCode;
                    AddDataToDataMap(varToCodeMap, dataXName, fqlX, data.GetSeriesParent() is ICS_CompSeries, scopedVariableMap);
                }

                var dataYName = data.Y.GetShortcutName();
                var fqlY = (useTransformed) ? data.GetTransformedYFqlCode() : data.GetAbsDefinition().FqlDataItem.Y.FqlCode;
                AddDataToDataMap(varToCodeMap, dataYName, fqlY, data.GetSeriesParent() is ICS_CompSeries, scopedVariableMap);
            }

            return varToCodeMap;
        }

        private static void AddDataToDataMap(Dictionary<string, string> mapping, string dataName, string fqlCode, bool isComp, TernarySearchTree<string> scopedVarMap)
        {
            // Non-composite data becomes a declaration: name "d1" with code "P" gives "var d1 =
            // P". Data under a composite series is wrapped between SET_SYMBOL('varID'); and
            // SET_SYMBOL().
            if (isComp)
            {
                fqlCode = "SET_SYMBOL('varID');var " + dataName + " = " + fqlCode + "SET_SYMBOL();";
            }
            else
            {
                fqlCode = "var " + dataName + " = " + fqlCode;
            }

            // Scoped variables are substituted after wrapping, so the declared name and the
            // wrapper text also pass through ReplaceValues.
            var fql = FqlUtils.ReplaceValues(fqlCode, scopedVarMap);
            DictionaryExtensions.AddIfKeyIsMissing(mapping, dataName, fql);
        }

        /// <summary>
        /// Resolve a new property (formula) on a chart.
        /// </summary>
        public string ResolveNewProperty(string name, string formula, FdsChartPropertyIdType idType, string id)
        {
            // This is a workaround for a bug in FDS.  If the property has no name it will fail, so give it a temporary name.
            if (string.IsNullOrEmpty(name))
            {
                name = "THIS_IS_A_INTERIM_PROPERTY_TO RESOLVE_A_VALUE";
            }

            // The property is created with a String result type in the User category.
            // ParseChildren runs before RequestUpdate, and the single Execute sits between request
            // and process. The chart's ResolveString action then turns the property's current
            // value into the returned string.
            var def = FdsChartPropertyDefinition.CreateVersion1FdsChartPropertyDefinition(name, formula, idType, FdsChartPropertyResultType.String, id);
            var prop = FdsChartPropertyFactory.CreatePropertyObject(_state, def, FdsChartPropertyCategoryType.User);
            prop.ParseChildren();

            var fql = new DataRequestGroup();
            prop.RequestUpdate(this, fql);
            _state.DataFetcher.Execute(fql);

            prop.ProcessUpdate(this, fql);

            return _state.GetChart().ObjectAction<string>("", ActionFlags.ACTION_NO_FLAGS, "ResolveString", prop.CurrentValue);
        }

        #region Event Methods
        /// <summary>
        /// Function to propagate events up to the chart from the plots
        /// </summary>
        protected virtual void OnPlotEvent(object sender, PropertyChangedEventArgs e)
        {
            // The "Frequency" event should only happen when the frequency is changed overall.
            if (e.PropertyName == ICS_Chart.FrequencyPropertyName)
            {
                // Only the Frequency change is forwarded; any other plot property change is not
                // raised on the chart.
                base.OnPropertyChanged(e.PropertyName);
            }
        }

        private void ForEachSeriesDo(Action<ICS_Series> seriesAction)
        {
            // Visits only the primary series of each plot, in plot order.
            foreach (var plot in Plots)
            {
                foreach (var series in plot.GetPrimarySeriesList())
                {
                    seriesAction(series);
                }
            }
        }

        #endregion

        public virtual void ReplaceSeries(ICS_Series originalSeries, ICS_Series newSeries)
        {
            // The new series takes the original's slot so its position in SeriesObjects is kept.
            // If the original isn't found, the new series is not inserted, although its data
            // objects are still added.
            var originalIndex = SeriesObjects.IndexOf(originalSeries);

            if (originalIndex >= 0)
            {
                _seriesObjects[originalIndex] = newSeries;
            }

            // The original's data objects are removed, and the new series' data is added without a
            // DataExists check.
            foreach (var data in originalSeries.DataGroup.DataSet.Where(data => (data != null)))
            {
                _icsDataObjects.Remove(data);
            }

            foreach (var data in newSeries.DataGroup.DataSet.Where(data => (data != null)))
            {
                _icsDataObjects.Add(data);
            }

            _canAcceptIdentifiers.Recompute();

            // Drawing tools that aren't ticker-based are moved from the replaced series to the
            // chart. This casts the original's Parent to ICS_Plot, which only runs when such a
            // tool exists.
            foreach (var dt in originalSeries.GetDrawingTools().Where(x => !DrawingToolBehaviors.GetBehavior(x.ToolType).IsTickerBased))
            {
                var plot = (ICS_Plot)originalSeries.Parent;
                RemoveSeries(dt.Name, plot.Name);
                GetDrawingToolsManager().AddDrawingToolToChart(dt);
            }

            HandleComparisonSeriesForReplacedSeries(newSeries);
        }

        public void CopyAsActiveChart()
        {
            // origKeys carries the interaction state captured when interactions are turned off,
            // and TurnOnSeriesInteractions restores it after the template is inserted and copied.
            IDictionary<string, long> origKeys = new Dictionary<string, long>();

            TurnOffSeriesInteractions(ref origKeys);

            _state.GetChart().ObjectAction("", ActionFlags.ACTION_NO_FLAGS, "InsertXMLTemplate", GetTemplate(true, ChartingFeatureCollection.Empty));
            _state.GetChart().CopyToClipboard(ChartClipboardFormat.ActiveChart);

            TurnOnSeriesInteractions(origKeys);
        }

        private bool SetChartFdsStatsLegend(ref List<ChartAttribute> attrs)
        {
            // Appends the stats tag to a non-empty LegendText that lacks it; for example "Title"
            // becomes "Title" followed by the tag. Legend is always set to true, and every plot
            // gets LegendBreak 1. Changes are applied to the objects and also appended to attrs,
            // with plot entries first and chart entries last. Returns whether the chart had legend
            // text.
            const string legendBreakAttrName = "LegendBreak";

            var additionalAttrs = new List<ChartAttribute>();

            var legendTextAttr = new ChartAttribute
            {
                ObjectName = "",
                AttributeName = "LegendText"
            };

            string legendText;

            if (!ObjectAttributes.TryGetAttributeValue(legendTextAttr.AttributeName, out legendText))
            {
                legendText = string.Empty;
            }

            if (!string.IsNullOrEmpty(legendText))
            {
                var statsString = Util.MakeTag("FDS_STATS");

                if (!legendText.Contains(statsString))
                {
                    legendTextAttr.AttributeValue = legendText + statsString;
                    additionalAttrs.Add(legendTextAttr);
                }
            }

            additionalAttrs.Add(new ChartAttribute
            {
                ObjectName = "",
                AttributeName = "Legend",
                AttributeValue = true.ToString().ToLowerInvariant()
            });

            var newBreak = new ChartAttribute
            {
                AttributeName = legendBreakAttrName,
                AttributeValue = "1",
            };
            foreach (var plot in Plots)
            {
                plot.ObjectAttributes.ChangeUserAttribute(newBreak.AttributeName, newBreak.AttributeValue);
                attrs.Add(new ChartAttribute
                {
                    ObjectName = plot.Name,
                    AttributeName = newBreak.AttributeName,
                    AttributeValue = newBreak.AttributeValue,
                });
            }

            foreach (var attr in additionalAttrs)
            {
                ObjectAttributes.ChangeUserAttribute(attr.AttributeName, attr.AttributeValue);
            }

            attrs.AddRange(additionalAttrs);

            return !string.IsNullOrEmpty(legendText);
        }

        /// <summary>
        /// Reverses SetChartFdsStatsLegend: removes the stats tag from LegendText and re-emits
        /// Legend with the value read from the attribute store, when one is found. Each plot's
        /// LegendBreak is re-emitted from its stored value, or "0" when none is found. As with
        /// setting, plot entries precede chart entries in attrs, and the return value reports
        /// whether LegendText was non-empty before removal.
        /// </summary>
        private bool RemoveChartFdsStatsLegend(ref List<ChartAttribute> attrs)
        {
            const string legendBreakAttrName = "LegendBreak";

            var additionalAttrs = new List<ChartAttribute>();

            var legendTextAttr = new ChartAttribute
            {
                ObjectName = "",
                AttributeName = "LegendText"
            };

            string legendText;
            if (!ObjectAttributes.TryGetAttributeValue(legendTextAttr.AttributeName, out legendText))
            {
                legendText = string.Empty;
            }

            if (!string.IsNullOrEmpty(legendText))
            {
                var statsString = Util.MakeTag("FDS_STATS");

                if (legendText.Contains(statsString))
                {
                    legendTextAttr.AttributeValue = legendText.Replace(statsString, string.Empty);
                    additionalAttrs.Add(legendTextAttr);
                }
            }

            string legend;
            if (ObjectAttributes.TryGetAttributeValue("Legend", out legend, true, true, false))
            {
                additionalAttrs.Add(new ChartAttribute
                {
                    ObjectName = "",
                    AttributeName = "Legend",
                    AttributeValue = legend
                });
            }

            var attributeNameToFind = legendBreakAttrName;
            foreach (var plot in Plots)
            {
                if (!plot.ObjectAttributes.TryGetAttributeValue(attributeNameToFind, out legend, true, true, false))
                {
                    legend = "0";
                }

                attrs.Add(new ChartAttribute
                {
                    ObjectName = plot.Name,
                    AttributeName = attributeNameToFind,
                    AttributeValue = legend,
                });

                plot.ObjectAttributes.ChangeUserAttribute(attributeNameToFind, legend);
            }

            foreach (var attr in additionalAttrs)
            {
                ObjectAttributes.ChangeUserAttribute(attr.AttributeName, attr.AttributeValue);
            }

            attrs.AddRange(additionalAttrs);

            return !string.IsNullOrEmpty(legendText);
        }
    }
}
