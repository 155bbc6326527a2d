/*
 * Manages the series on a chart: adding series groups and formula-based "SL" series, building and
 * applying the editable adapter snapshot, duplicating series and trendlines, removing series along
 * with their data objects, annotations, properties and numbering, and handling title and
 * annotation changes. Most data work follows a three-step protocol: Request* calls queue queries
 * into a shared DataRequestGroup, _state.DataFetcher.Execute runs them once, and the matching
 * Process* calls consume the results, so the three must run in that order on the same group. The
 * shared state is SeriesObjects/_seriesObjects, the _icsDataObjects pool, the m_mAnnotations map
 * keyed by parent name, and the per-plot series numbers kept in _state. Most changes end by
 * raising RefreshALVATECChart and, for the series list, RaiseSeriesCollectionUpdated.
 */
#region using

using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics.Contracts;
using System.Dynamic;
using System.Linq;
using System.Text;
using BelreVo.Interop.WelleDorUnicode;
using BelreVo.Interop.EvdaRex;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.Drawings;
using BelreVo.Platform.Application.ICS.General.EaTorvozoService;
using BelreVo.Platform.Application.ICS.General.Utilities;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.EconAnalysis;
using BelreVo.Platform.Application.ICS.Model.Axis;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Series;
using BelreVo.Platform.Application.ICS.Model.Documents;
using BelreVo.Platform.Application.ICS.Model.Logging;
using BelreVo.Platform.Application.ICS.Model.Property;
using BelreVo.Platform.Application.ICS.Model.Services;

#endregion using

namespace BelreVo.Platform.Application.ICS.Model
{
    public abstract partial class ICS_Chart : ICS_Object, ISingleDimensionAttributes
    {
        /// <summary>
        /// Rebasing happens only when the chart's end date is Latest and DateParsingUtilities
        /// succeeds; in every other case, including a failed rebase, the caller gets back the same
        /// date object.
        /// </summary>
        public ContextRelativeDate AdjustGivenDate(ContextRelativeDate date)
        {
            return (EndDate.DateEnum == ContextRelativeDateEnum.Latest
            && DateParsingUtilities.TryRebaseRelativeDateToNow(date, out ContextRelativeDate dateRelativeToNow))
                ? dateRelativeToNow
                : date;
        }

        /// <summary>
        /// Convenience overload with no extra attributes.
        /// </summary>
        public void AddSeriesGroup(string seriesId, string plotName)
        {
            AddSeriesGroup(seriesId, plotName, null);
        }

        /// <summary>
        /// Looks the group up by id in the series collection; an unknown id is ignored silently and
        /// nothing is added.
        /// </summary>
        public void AddSeriesGroup(string seriesId, string plotName, IList<string> extraAttrs)
        {
            SeriesGroup seriesGroup = _state.GetSeriesCollection().getSeriesGroup(seriesId);
            if (seriesGroup == null)
            {
                return;
            }
            AddSeriesGroup(seriesGroup, plotName, extraAttrs);
        }

        /// <summary>
        /// Only the "Bollinger Bands Group" id reserves a numbered slot from _state for the target
        /// plot; every other group passes -1 as its series number. A chart refresh event is raised
        /// once the group has been added.
        /// </summary>
        public ICS_SeriesGroup AddSeriesGroup(SeriesGroup seriesGroup, string plotName, IList<string> extraAttrs)
        {
            Contract.Requires(seriesGroup != null, "null != seriesGroup");
            Contract.Requires(plotName != null, "null != plotName");

            int seriesNum = -1;
            if (seriesGroup.getSeriesId() == "Bollinger Bands Group")
            {
                seriesNum = _state.GetNextSeriesNumber(plotName, seriesGroup.getSeriesId());
            }
            var retVal = AddSeriesGroup(seriesGroup, plotName, extraAttrs, seriesNum);
            RaiseChartEvent(new RefreshALVATECChart());
            return retVal;
        }

        /// <summary>
        /// The adapter is a snapshot of the editable series on one plot for a ticker. parentName
        /// may name either a series or a plot; a series name is first resolved to the name of its
        /// parent plot. Only series that are non-null, editable, in DataMode.Edit and on that same
        /// plot contribute, and a series whose GetAdapterDataItem returns null is left out. Start
        /// and end dates are written as FQL-compliant strings.
        /// </summary>
        public ICS_Adapter GetAdapter(string parentName, string ticker)
        {
            var ret = new ICS_Adapter();
            string plotName;
            if (GetSeries(parentName) != null)
            {
                plotName = GetParentPlot(parentName).Name;
            }
            else
            {
                plotName = parentName;
            }
            ret.Ticker = ticker;
            ret.StartDate = StartDate.GetFqlCompliantString();
            ret.EndDate = EndDate.GetFqlCompliantString();
            var dataItems = new List<ICS_Adapter.Data>();
            foreach (var series in SeriesObjects)
            {
                if (series == null
                    || !series.IsEditable
                    || series.GetMode() != DataMode.Edit)
                {
                    continue; //Only deal with things we can edit.
                }
                string seriesName = series.Name;

                // Series with no parent plot, or on a different plot, belong to another adapter.
                if (GetParentPlot(seriesName) == null
                   || GetParentPlot(seriesName).Name != plotName)
                {
                    continue;
                }

                var adapterData = series.GetAdapterDataItem(ticker);
                if (adapterData != null)
                {
                    dataItems.Add(adapterData);
                }
            }
            ret.DataItems = dataItems;
            return ret;
        }

        /// <summary>
        /// Applies an edited adapter back to the chart. A null adapter does nothing. When
        /// parentName is not a series, it is used directly as the plot name. Each item's State
        /// decides the work: updated items replace their series, deleted items are removed, new
        /// items are added, and any other state is ignored. All data queries go into one
        /// DataRequestGroup, which is executed once between the request pass and the process pass.
        /// </summary>
        internal void ProcessAdapter(string parentName, ICS_Adapter adapter)
        {
            if (adapter == null)
            {
                return;
            }
            var fqlRequests = new DataRequestGroup();
            ICS_Plot parentPlot;
            string plotName;
            if (GetSeries(parentName) != null)
            {
                parentPlot = GetParentPlot(parentName);
                plotName = parentPlot.Name;
            }
            else
            {
                TryGetPlot(parentName, out parentPlot);
                plotName = parentName;
            }

            var itemsInAdapter = adapter.DataItems;
            var newSeriesDict = new Dictionary<ICS_Adapter.Data, ICS_Series>();
            var immediateUpdate = false;

            // When the chart type can resample econ series, new and updated items are first sent
            // in one post request so the service can rewrite their formula and label. Each item's
            // key is its array index as a string, so the third item is sent as "2" and its
            // response is matched back by parsing SeriesId.
            if (ChartTypeBehavior.CanResampleEconSeries)
            {
                var serviceFactory = _state.ServiceProvider.GetServiceOrThrow<EaServiceTorvozoProtocolFactory>();
                var req = EaServiceUpdateRequest.CreatePostRequest();
                var adapterData = itemsInAdapter.ToArray();
                for (var i = 0; i < adapterData.Length; i++)
                {
                    if (adapterData[i].State == ICS_Adapter.Data.SeriesState.SS_UPDATED_SL
                        || adapterData[i].State == ICS_Adapter.Data.SeriesState.SS_UPDATED
                        || adapterData[i].State == ICS_Adapter.Data.SeriesState.SS_NEW) // if Stream Left or updated, always resample
                    {
                        var series = GetSeries(adapterData[i].Name);
                        var expression = adapterData[i].Formula;
                        var guid = i.ToString();
                        var freq = adapterData[i].Frequency;
                        // A new item sends only its formula and frequency. An updated item also
                        // sends its original frequency, the current series' Y FQL code, and the
                        // description taken from its label.
                        if (adapterData[i].State == ICS_Adapter.Data.SeriesState.SS_NEW)
                        {
                            req.AddItem(expression, guid, freq);
                        }
                        else
                        {
                            var oldFreq = adapterData[i].OriginalFrequency;
                            var desc = Util.GetDescFromLabel(series.Label);
                            var fqlCode = series.GetDefaultPrimaryDataSource().GetAbsDefinition().FqlDataItem.Y.FqlCode;
                            req.AddItem(expression, guid, freq, oldFreq, fqlCode, desc);
                        }
                    }
                }

                var future = serviceFactory.CreateProtocol<List<EaServiceUpdateResponse>>();
                // The service is called only when at least one item was queued.
                if (req.slObjects.Any())
                {
                    var eaServiceResp = future.Execute(req);
                    if (eaServiceResp?.ResponseData?.Any() == true)
                    {
                        foreach (var result in eaServiceResp.ResponseData)
                        {

                            // Responses with a non-numeric id or an index outside the array are
                            // skipped. For example, SeriesId "5" with three items is dropped.
                            if (!int.TryParse(result.SeriesId, out var index) || index >= adapterData.Length || index < 0)
                            {
                                continue;
                            }
                            var data = adapterData[index];
                            if (data != null)
                            {
                                GetSeries(data.Name);
                                // The adapter item is changed in place, so the main loop below
                                // builds its series from the service's returned FQL and label.
                                data.Formula = result.Fql;
                                data.Description = result.Label;
                            }
                        }
                    }
                }
            }

            foreach (var dataItem in itemsInAdapter)
            {
                FrequencySetting frequency = FrequencySetting.GetOrCreate(dataItem.Frequency);

                // An item that needs a ticker and uses the chart's current automatic frequency is
                // stored as FrequencySetting.Automatic rather than as that concrete frequency.
                if (dataItem.NeedsTicker && frequency == _state.GetAutomaticFrequency())
                {
                    frequency = FrequencySetting.Automatic;
                }
                string equation = dataItem.Formula;
                var currencyInfo = new CurrencyInfo(dataItem.Currency);
                // The defaulted flag takes precedence over the item's own currency string.
                if (dataItem.IsDefaultedCurrency)
                {
                    currencyInfo = CurrencyInfo.Default;
                }
                // An updated item is rebuilt as a new date/value definition and swapped in for the
                // old series in its parent plot. Items whose series or parent plot cannot be found
                // are skipped.
                if (dataItem.State == ICS_Adapter.Data.SeriesState.SS_UPDATED ||
                    dataItem.State == ICS_Adapter.Data.SeriesState.SS_UPDATED_SL)
                {
                    ICS_Series updatedSeries = GetSeries(dataItem.Name);
                    var seriesParent = updatedSeries.Parent as ICS_Plot;

                    if (updatedSeries == null || seriesParent == null)
                    {
                        continue;
                    }

                    // DuplicateSeries checks for this same "ICS Series" literal to decide whether
                    // a series is re-added from its formula.
                    var definition = _state.ServiceProvider.GetServiceOrThrow<ISeriesLibrary>()
                        .CreateDateValueSeries(
                            "ICS Series", // DO NOT CHANGE
                            dataItem.Description,
                            dataItem.Formula,
                            string.Empty, // xBucket
                            dataItem.NeedsTicker,
                            dataItem.SupportsFiscal,
                            xType: DataType.Date,
                            type: DataType.Float
                        );

                    definition.DefaultFrequency = frequency.ResolvedId;
                    var seriesInfo = new SeriesInfo(definition);

                    // The replacement series is the one recorded in newSeriesDict. Here it only
                    // queues its data request; processing happens after Execute.
                    var newSeries = seriesParent.ReplaceSeries(updatedSeries, seriesInfo, new List<string>());

                    newSeries.SetCurrency(currencyInfo);
                    newSeries.RequestUpdate(true, fqlRequests: fqlRequests);
                    newSeriesDict.Add(dataItem, newSeries);
                }
                else if (dataItem.State == ICS_Adapter.Data.SeriesState.SS_DELETED)
                {
                    RemoveSeries(dataItem.Name, false, false);
                    immediateUpdate = true;
                }
                else if (dataItem.State == ICS_Adapter.Data.SeriesState.SS_NEW)
                {
                    // The log payload is built in a lambda, so it is evaluated only inside
                    // TryLogAsJsonValue.
                    LogUsageUtilities.TryLogAsJsonValue(LoggingConstants.UsageLogging, "SLSeriesAdded",
                        () => new { Equation = dataItem.Description, ItemName = equation, FreqName = frequency.DisplayDescription, NeedsTicker = dataItem.NeedsTicker, SupportsFiscal = dataItem.SupportsFiscal, DocumentPath = ChartDocumentInfo.GuiFilePathInfo.ToString(), ChartTypeBehavior = this.ChartTypeBehaviorKey });

                    // New series are created on the resolved plot and queue their requests into
                    // the shared group. Their processing is deferred to the pass after Execute.
                    ICS_Series newSeries = RequestAddSLSeries(plotName,
                        equation,
                        frequency,
                        dataItem.Description,
                        dataItem.NeedsTicker,
                        fqlRequests,
                        dataItem.SupportsFiscal,
                        currencyInfo,
                        XAxis
                        );
                    newSeriesDict.Add(dataItem, newSeries);
                }
            }

            if (immediateUpdate)
            {
                parentPlot.RequestUpdate(true, fqlRequests: fqlRequests);
            }

            RequestAttributePropertyUpdate(fqlRequests, true);

            // This single execution serves every request queued above. Each Process call below
            // depends on it having already run.
            _state.DataFetcher.Execute(fqlRequests);

            // The second pass walks the items in the same order as the first. Only new and updated
            // items reach the transformation-name step; deleted and other items continue early.
            foreach (var item in itemsInAdapter)
            {
                if (item.State == ICS_Adapter.Data.SeriesState.SS_NEW)
                {
                    ProcessAddSLSeries(newSeriesDict[item], fqlRequests, true);
                }
                else if (item.State == ICS_Adapter.Data.SeriesState.SS_UPDATED ||
                         item.State == ICS_Adapter.Data.SeriesState.SS_UPDATED_SL)
                {
                    newSeriesDict[item].ProcessUpdate(true, fqlRequests: fqlRequests);
                }
                else
                {
                    continue;
                }
                // The adapter's transformation name is applied only when no resampling took place
                // and it differs from the description under an ordinal, case-sensitive comparison.
                if (!ChartTypeBehavior.CanResampleEconSeries && !item.TransName.Equals(item.Description, StringComparison.Ordinal))
                {
                    newSeriesDict[item].SetTransName(item.TransName);
                }
            }

            if (immediateUpdate)
            {
                parentPlot.ProcessUpdate(true, fqlRequests: fqlRequests);
            }

            ProcessAttributePropertyUpdate(fqlRequests, true);
            RaiseChartEvent(new RefreshALVATECChart());
        }

        /// <summary>
        /// One-shot wrapper for adding a single SL series. It uses its own request group and runs
        /// request, Execute and process back to back. The color threshold is set before the data is
        /// fetched.
        /// </summary>
        public ICS_Series AddSLSeries(string plotName, string FqlCode, FrequencySetting freq,
            string label, bool needsTicker, bool supportsFiscal, bool forceRefresh, IXAxis xAxis,
            string colorThreshold = "", EndOfLineLabelsType endOfLineLabels = EndOfLineLabelsType.None)
        {
            DataRequestGroup fqlRequests = new DataRequestGroup();
            ICS_Series newSeries = RequestAddSLSeries(plotName, FqlCode, freq, label, needsTicker, fqlRequests, supportsFiscal, CurrencyInfo.Default, xAxis, endOfLineLabels);
            newSeries.ColorThreshold = colorThreshold;
            _state.DataFetcher.Execute(fqlRequests);
            ProcessAddSLSeries(newSeries, fqlRequests, false);
            return newSeries;
        }

        /// <summary>
        /// First half of adding an SL series. It creates the series through the helper and queues
        /// its data and the chart's attribute-property requests into the caller's group. The caller
        /// must Execute that group and then pass the same group to ProcessAddSLSeries.
        /// </summary>
        public virtual ICS_Series RequestAddSLSeries(string plotName, string FqlCode, FrequencySetting freq,
            string label, bool needsTicker, DataRequestGroup fqlRequests, bool supportsFiscal, CurrencyInfo currency, IXAxis xAxis,
            EndOfLineLabelsType endOfLineLabels = EndOfLineLabelsType.None)
        {
            ICS_Series newSeries = RequestAddSLSeriesHelper(plotName, FqlCode, freq, label, needsTicker, supportsFiscal, currency, xAxis, endOfLineLabels);
            newSeries.RequestUpdate(true, fqlRequests: fqlRequests);
            RequestAttributePropertyUpdate(fqlRequests, true);
            return newSeries;
        }

        /// <summary>
        /// Second half of adding an SL series, run after the group has been executed. It processes
        /// the series data, lets the parent plot choose an axis, adds stats only when
        /// StatsDisplayMode is AllSeries, and registers the series on the chart. It then pushes the
        /// parent's user attributes and the parent–child link to the chart, refreshes the crosshair
        /// tooltip, and raises the collection-updated event.
        /// </summary>
        public virtual void ProcessAddSLSeries(ICS_Series newSeries, DataRequestGroup fqlRequests, bool queueSeriesProperty)
        {
            ICS_Plot newParent = newSeries.Parent as ICS_Plot;
            newSeries.ProcessUpdate(true, fqlRequests: fqlRequests);
            if (newParent != null)
            {
                newParent.DoAxisDetermination(newSeries);
            }
            if (StatsDisplayMode == StatsDisplayType.AllSeries)
            {
                var manualDataItem = new List<ChartAttribute>();
                newSeries.SetFdsStats(ref manualDataItem);
            }
            newSeries.AddMyselfToChart();
            _state.GetChart().SetAttributes(newParent.Name, SetFlags.SET_NO_FLAGS, newParent.ObjectAttributes.GetUserAttributes());
            _state.GetChart().SetChild(newParent.Name, newSeries.Name, ChildFlags.CHILD_NO_FLAGS);
            _state.GetStyleset().UpdateCrosshairsTooltip();
            RaiseSeriesCollectionUpdated();
        }

        /// <summary>
        /// Duplicates a series on the chart.
        /// </summary>
        /// <param name="originalSeriesName">The original series name.</param>
        /// <param name="toPlot">The plot to add the series to (optional)</param>
        /// <returns>Returns the ICS_Series object of the newly created series.</returns>
        public ICS_Series DuplicateSeries(string originalSeriesName, string toPlot = null)
        {
            ICS_Series origSeries = GetSeries(originalSeriesName);
            if (origSeries == null)
            {
                return null;
            }

            // The original Y axis is passed as an attribute in the form "OnYAxis=Y" plus the axis
            // number, so axis 2 gives "OnYAxis=Y2". That attribute is only used on the
            // series-group path; both paths set the axis again afterwards.
            var duplicateSeriesAttrs = new List<string>();
            int axis = origSeries.GetAxis();
            duplicateSeriesAttrs.Add("OnYAxis=Y" + axis);
            ICS_Plot parent = GetParentPlot(originalSeriesName);
            if (parent == null)
            {
                return null;
            }

            string plotName = toPlot ?? parent.Name;

            FrequencySetting origFreq = origSeries.Frequency;

            var seriesId = origSeries.GetSeriesId();
            // A formula-based series is re-added from its transformed Y FQL code with the original
            // label, frequency and X axis. Any other series is re-added by its group id.
            if (seriesId == "ICS Series")
            {
                ICS_Data origData = origSeries.GetDefaultPrimaryDataSource();
                string origEquation = origData.GetTransformedYFqlCode();
                FrequencySetting freq = origFreq;
                AddSLSeries(plotName, origEquation, freq, origSeries.Label, origData.NeedsTicker, true, false, origSeries.XAxis);
            }
            else
            {
                AddSeriesGroup(seriesId, plotName, duplicateSeriesAttrs);
            }

            // The copy is taken as the last entry in SeriesObjects, and the variable is reused so
            // the rest of the method works on the copy.
            origSeries = SeriesObjects.Last();

            // Only a non-automatic frequency is copied onto the duplicate; an automatic one is
            // left as it is.
            if (FrequencySetting.Automatic != origFreq) // self is the default
            {
                UpdateIndividualFreq(origSeries.Name, origFreq, false, false);
            }

            origSeries.SetAxis(axis);
            _state.GetStyleset().UpdateCrosshairsTooltip();
            RaiseChartEvent(new RefreshALVATECChart());
            return origSeries;
        }

        /// <summary>
        /// Looks the series up by name. A name that is missing or not a drawing series is ignored.
        /// </summary>
        public void CopyDrawingTool(string originalSeriesName)
        {
            var origSeries = GetSeries(originalSeriesName) as DrawingSeries;
            if (origSeries == null)
            {
                return;
            }
            CopyDrawingTool(origSeries);
        }

        /// <summary>
        /// Only trendlines can be copied; any other tool type throws NotImplementedException.
        /// </summary>
        public DrawingSeries CopyDrawingTool(DrawingSeries series)
        {
            Contract.Requires(series != null, "series != null");
            DrawingSeries newDrawingSeries;

            if (series.DrawingData.ToolType == DrawingTools.Trendlines)
            {
                // The original's custom attributes are brought up to date before its data is
                // copied. The copy's name is cleared for the new tool.
                series.UpdateCustomAttributes();

                var trendlineData = new TrendlineData((TrendlineData)series.DrawingData);
                trendlineData.Name = string.Empty;

                double[] endPoints = {
                    trendlineData.FirstValue,
                    trendlineData.SecondValue
                };

                // Both endpoint values are adjusted by -.1 on the axis the original is bound to,
                // and the adjusted values are written into the copy. This places the copy at
                // different values from the original.
                var axis = _state.GetChart().ObjectAction<string>(series.Name, ActionFlags.ACTION_NO_FLAGS,
                    "QueryAxisBinding",
                    "2");
                _state.GetChart().AdjustDataPoints(axis, ref endPoints, -.1);

                trendlineData.FirstValue = endPoints[0];
                trendlineData.SecondValue = endPoints[1];

                newDrawingSeries = GetDrawingToolsManager().AddDrawingToolToChart(trendlineData);
            }
            else
            {
                throw new NotImplementedException("Copy drawing tool not implemented for this tool type");
            }

            return newDrawingSeries;
        }
        public virtual void RemoveSeries(string seriesName, bool forceUpdate, bool removeGroup)
        {
            // Remove the children of this series from the chart's state, otherwise they won't be removed properly.
            ICS_Series series = GetSeries(seriesName);
            if (series != null)
            {
                ICS_SeriesGroup seriesGroup = series.SeriesGroup;
                ICS_Plot parentPlot = GetParentPlot(seriesName);
                var plotName = string.Empty;

                if (parentPlot != null)
                {
                    plotName = parentPlot.Name;
                }

                // The series itself is removed unless a whole group is being removed and the
                // series has one. In that case the loop removes every member of the group instead.
                // Without removeGroup, the other members are only unlinked from the group.
                bool removeMyself = !removeGroup || seriesGroup == null;

                if (seriesGroup != null)
                {
                    foreach (var childSeries in seriesGroup.Series)
                    {
                        if (removeGroup)
                        {
                            RemoveSeries(childSeries.Name, plotName, forceUpdate, true, true);
                        }
                        else
                        {
                            childSeries.SeriesGroup = null;
                        }
                    }
                }
                if (removeMyself)
                {
                    RemoveSeries(seriesName, plotName, forceUpdate, true, true);
                }
            }
        }

        /// <summary>
        /// Shorthand that removes a series without a refresh, while still deleting its annotations
        /// and renumbering the remaining series.
        /// </summary>
        internal virtual void RemoveSeries(string seriesName, string plotName)
        {
            RemoveSeries(seriesName, plotName, false, true, true);
        }

        /// <summary>
        /// Full removal of a single series. Unknown names return at once. If the plot cannot be
        /// found, the series' components are still removed before returning, but the series stays
        /// in the list.
        /// </summary>
        internal virtual void RemoveSeries(string seriesName, string plotName, bool forceRefresh, bool removeAnnotations, bool doSeriesRenumbering)
        {
            int seriesIndex = -1;
            if (!GetSeriesIndex(seriesName, ref seriesIndex))
            {
                return;
            }

            SeriesObjects[seriesIndex].RemoveAllComps(false, true);

            ICS_Plot parentPlot;

            //if plot is not present
            if (!TryGetPlot(plotName, out parentPlot))
            {
                return;
            }

            // On a volume plot, the threshold attributes are named "Y" plus the axis number,
            // except that axis 0 or 1 uses no number. So axis 3 gives "Y3"+ThreshMax, while axis 1
            // gives "Y"+ThreshMax. The attributes are removed from the plot's style and cleared on
            // the chart.
            if (parentPlot.Type == "Volume Plot")
            {
                ICS_Series volumeSeries = GetSeries(seriesName);
                if (volumeSeries != null)
                {
                    string axis = volumeSeries.GetAxis().ToString();
                    if (axis == "1" || axis == "0")
                    {
                        axis = "";
                    }
                    string threshMax = new StringBuilder("Y").Append(axis).Append(FdsChartConstants.ThreshMax).ToString();
                    string threshMin = new StringBuilder("Y").Append(axis).Append(FdsChartConstants.ThreshMin).ToString();
                    parentPlot.ObjectAttributes.RemoveStyleAttribute(threshMax);
                    parentPlot.ObjectAttributes.RemoveStyleAttribute(threshMin);
                    _state.GetChart().SetAttribute(plotName, SetFlags.SET_NO_FLAGS, threshMax, "");
                    _state.GetChart().SetAttribute(plotName, SetFlags.SET_NO_FLAGS, threshMin, "");
                }
            }

            ICS_Series s = GetSeries(seriesName);

            if (s == null)
            {
                return;
            }

            DrawingSeries ds = s as DrawingSeries;
            // A series-based drawing tool is detached from the series it is drawn on before it
            // goes away.
            if (ds != null && ds.IsSeriesBasedTool())
            {
                var drawingData = ds.DrawingData as SeriesDrawingData;
                if (drawingData != null)
                {
                    ICS_Series removedSeries = GetSeries(drawingData.Series);
                    if (removedSeries != null)
                    {
                        removedSeries.RemoveDrawingTool(drawingData);
                    }
                }
                if (ds.IsTickerBasedTool() && !ds.IsSeriesBasedTool())
                {
                    GetDrawingToolsManager().RemoveDrawingTool(ds.Name);
                }
            }

            PropertyLibrary pLib = _state.GetPropertyLibrary();

            // With renumbering, every series property value is removed from the chart first,
            // because series numbers are about to change. After that, this series is dropped from
            // the property library.
            if (s.SupportsSeriesProperty)
            {
                if (doSeriesRenumbering)
                {
                    var propertiesToRemove = pLib.SeriesProperties.RemoveAllSeriesPropertyValues();
                    pLib.RaiseRemovePropertiesFromFdsChart(propertiesToRemove);
                }
                pLib.SeriesProperties.RemoveSeries(s);
            }

            // Attribute properties cleared from the series are also removed from the chart.
            var clearedPropertyList = s.ClearAllAttributesProperties(true);
            pLib.RaiseRemovePropertiesFromFdsChart(clearedPropertyList);

            RemoveSeriesAnnotations(seriesName, removeAnnotations);
            // Iterates a copy of the list, because the nested removals can detach tools from this
            // series while the loop is running.
            foreach (SeriesDrawingData drawingData in new List<SeriesDrawingData>(s.GetDrawingTools()))
            {
                if (drawingData != null)
                {
                    RemoveSeries(drawingData.Name, false, false);
                }
            }

            s.RemoveMyselfFromFdsChart();
            // Collects the pool indexes of data objects used by no other series. The HashSet drops
            // repeats when a data object appears more than once.
            var idxMap = new HashSet<int>();

            if (seriesIndex != -1 && seriesIndex < SeriesObjects.Count)
            {
                var currSeries = SeriesObjects[seriesIndex];

                foreach (ICS_Data data in currSeries.GetAllChildrenObjects())
                {
                    if (IsDataDeletable(data, currSeries))
                    {
                        int idx = _icsDataObjects.IndexOf(data);
                        if (idx >= 0)
                        {
                            idxMap.Add(idx);
                        }
                    }
                }
            }

            // Removing in descending order keeps the remaining indexes valid. For {2, 5}, index 5
            // is removed before index 2.
            foreach (var idx in idxMap.OrderByDescending((int idx) => idx))
            {
                _icsDataObjects[idx].Dispose();
                _icsDataObjects.RemoveAt(idx);
            }

            _seriesObjects.RemoveAt(seriesIndex);
            // Frees the series number this series held on the plot in _state.
            var currSeriesNum = s.GetMyStoredSeriesNumber(plotName);
            _state.RemoveSeriesNumber(plotName, seriesName, currSeriesNum);

            // After renumbering, each remaining series on the same plot with a stored number of 0
            // or more gets that number as its auto-color index.
            if (doSeriesRenumbering)
            {
                foreach (ICS_Series series in SeriesObjects)
                {
                    var currSerName = series.Name;
                    var currParentPlot = GetParentPlot(currSerName);
                    if (currParentPlot != null)
                    {
                        var parentPlotName = currParentPlot.Name;
                        var seriesNum = series.GetMyStoredSeriesNumber(parentPlotName);
                        if (parentPlotName == plotName && seriesNum > -1)
                        {
                            series.SetSeriesAutoColorIndex(seriesNum);
                        }
                    }
                }
            }

            // Records whether the removed series was the plot's first series before it is
            // detached. When the snap-to-series setting is on, crosshair snap naming is then
            // redone; the setting counts as true when it is not stored.
            var isFirst = false;
            if (parentPlot.Series.Count >= 1)
            {
                ICS_Series firstSeries = parentPlot.Series[0];
                if (firstSeries != null && firstSeries.Name == seriesName)
                {
                    isFirst = true;
                }
            }

            parentPlot.RemoveChild(seriesName);
            var isSnapToSeries = true;
            _state.StateImpl.TryGetBool("ICS$SNAP_TO_SERIES_SETTING", ref isSnapToSeries);
            if (isFirst & isSnapToSeries)
            {
                DoCrosshairSnapSeriesNaming();
            }
            var styleSet = _state.GetStyleset();
            styleSet.UpdateCrosshairsTooltip();

            SetCanOpenTopPanel();
            // With forceRefresh, series that support series properties run a full
            // request/Execute/process cycle for chart attribute properties, and then the chart is
            // refreshed. The collection-updated event is raised in every case.
            if (forceRefresh)
            {
                if (s.SupportsSeriesProperty)
                {
                    var fqlRequests = new DataRequestGroup();
                    RequestAttributePropertyUpdate(fqlRequests, true);
                    _state.DataFetcher.Execute(fqlRequests);
                    ProcessAttributePropertyUpdate(fqlRequests, true);
                }

                RaiseChartEvent(new RefreshALVATECChart());
            }
            RaiseSeriesCollectionUpdated();
        }

        /// <summary>
        /// With deleteAnnotations, each annotation is removed through RemoveAnnotation, iterating a
        /// copy so the stored list can change underneath. Otherwise only the annotation labels are
        /// unset as children on the chart. In both cases the stored list for the series is then
        /// looked up again and emptied.
        /// </summary>
        protected void RemoveSeriesAnnotations(string seriesName, bool deleteAnnotations)
        {
            List<ICS_Annotation> annotList = null;
            if (m_mAnnotations.TryGetValue(seriesName, out annotList))
            {
                List<ICS_Annotation> fullAnnotationList = null;

                if (deleteAnnotations)
                {
                    fullAnnotationList = new List<ICS_Annotation>(annotList);

                    foreach (var annot in fullAnnotationList)
                    {
                        RemoveAnnotation(annot.selectedAnnot, seriesName);
                    }
                }
                else
                {
                    var customAnnotList = annotList.Select(a => a.AnnotLabel).ToList();

                    _state.GetChart().UnsetChildren(seriesName, customAnnotList, ChildFlags.CHILD_NO_FLAGS);
                }
                if (m_mAnnotations.TryGetValue(seriesName, out fullAnnotationList))
                {
                    fullAnnotationList.Clear();
                }
            }
        }

        /// <summary>
        /// Returns false as soon as any other series' DataGroup.DataSet holds this same data
        /// object, compared with ==. The check visits every item of every other series.
        /// </summary>
        private bool IsDataDeletable(ICS_Data icsDataObject, ICS_Series parentSeries)
        {
            var potentialOwningSeries = SeriesObjects.Where(series => !(series == parentSeries));

            foreach (var series in potentialOwningSeries)
            {
                var everyExistingDataItem = series.DataGroup.DataSet.Where(dataItem => dataItem != null).ToList();
                foreach (var existingData in everyExistingDataItem)
                {
                    if (icsDataObject == existingData)
                    {
                        return false;
                    }
                }
            }
            return true;
        }

        /// <summary>
        /// Null is ignored. Duplicates are detected with CompareTwoDataNames rather than by
        /// reference, so an object whose name matches an existing one is not added.
        /// </summary>
        public void AddDataIfNonexistant(ICS_Data data)
        {
            if (data == null)
            {
                return;
            }

            if (!DataExists(data))
            {
                _icsDataObjects.Add(data);
            }
        }

        private bool DataExists(ICS_Data otherData)
        {
            if (otherData == null)
            {
                return false;
            }

            foreach (ICS_Data data in _icsDataObjects)
            {
                if (CompareTwoDataNames(data, otherData))
                {
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// An empty plot name, or "FDSChart", targets the chart itself. An unknown plot name is
        /// ignored.
        /// </summary>
        internal void HandleTitleTextChanged(string plotName, string attributeName, string text)
        {
            if (string.IsNullOrEmpty(plotName) || plotName == "FDSChart")
            {
                HandleTitleTextChangedForMyself(attributeName, text);
                return;
            }

            ICS_Plot plot;
            //if plot is not present
            if (!TryGetPlot(plotName, out plot))
            {
                return;
            }

            HandleTitleTextChangedForPlot(plot, attributeName, text);
        }

        /// <summary>
        /// Chart titles are build attributes. The change is followed by a full
        /// request/Execute/process cycle for the chart's attribute properties, then a refresh.
        /// </summary>
        private void HandleTitleTextChangedForMyself(string attributeName, string text)
        {
            DataRequestGroup fqlRequests = new DataRequestGroup();
            ObjectAttributes.ChangeBuildAttribute(attributeName, text);
            RequestAttributePropsUpdate(fqlRequests, false);
            _state.DataFetcher.Execute(fqlRequests);
            ProcessAttributePropsUpdate(fqlRequests, false);
            RaiseChartEvent(new RefreshALVATECChart());
        }

        /// <summary>
        /// Plot titles are user attributes on the plot. The plot runs its own
        /// request/Execute/process cycle before the chart is refreshed.
        /// </summary>
        private void HandleTitleTextChangedForPlot(ICS_Plot plot, string attributeName, string text)
        {
            Contract.Requires(plot != null, "plot != null");

            DataRequestGroup fqlRequests = new DataRequestGroup();
            plot.ObjectAttributes.ChangeUserAttribute(attributeName, text);
            plot.RequestAttributePropsUpdate(fqlRequests, false);
            _state.DataFetcher.Execute(fqlRequests);
            plot.ProcessAttributePropsUpdate(fqlRequests, false);
            RaiseChartEvent(new RefreshALVATECChart());
        }

        /// <summary>
        /// Works as a toggle: an annotation equal to one already stored under parentName is
        /// removed; otherwise it is added.
        /// </summary>
        public void HandleAnnotation(SelectedAnnotation annotation, String parentName)
        {
            List<ICS_Annotation> existingAnnotations = null;
            if (m_mAnnotations.TryGetValue(parentName, out existingAnnotations))
            {
                foreach (ICS_Annotation existing in existingAnnotations)
                {
                    if (existing.isEqual(annotation))
                    {
                        RemoveAnnotation(annotation, parentName);
                        return;
                    }
                }
            }
            // If not removed already, then add annotation to series
            AddAnnotation(annotation, parentName);
            return;
        }

        /// <summary>
        /// Returns deep clones, so callers cannot change the stored annotations. The result is
        /// empty when parentName has none.
        /// </summary>
        public IEnumerable<SelectedAnnotation> GetSelectedAnnotations(string parentName)
        {
            var selectedAnnots = new List<SelectedAnnotation>();
            List<ICS_Annotation> seriesAnnotList;
            if (GetAnnotationList().TryGetValue(parentName, out seriesAnnotList))
            {
                selectedAnnots.AddRange(seriesAnnotList.Select(e => e.selectedAnnot.DeepClone()));
            }
            return selectedAnnots;
        }

        /// <summary>
        /// Default overload that passes true for both flags of the four-argument AddAnnotation.
        /// </summary>
        public void AddAnnotation(SelectedAnnotation annot, string parentName)
        {
            AddAnnotation(annot, parentName, true, true);
        }
    }
}
