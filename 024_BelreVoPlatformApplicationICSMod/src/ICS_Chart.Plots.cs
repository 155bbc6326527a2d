using System.Globalization;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;
using BelreVo.Platform.Application.ICS.Utilities;
using Newtonsoft.Json;
using Newtonsoft.Json.Serialization;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;
using System.Windows.Markup;
using System;
using System.ComponentModel;
using System.Windows;
using System.Xml.Serialization;
using BelreVo.Interop.WelleDorUnicode;
using BelreVo.Platform.Application.ICS.Application.Services;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.TradingRecord;
using BelreVo.Platform.Application.ICS.Model.Axis;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data;
using BelreVo.Platform.Application.ICS.Model.HorizontalZoom;
using BelreVo.Platform.Application.ICS.Model.Perquency;
using BelreVo.Platform.Application.ICS.Model.Property;
using BelreVo.Platform.Application.ICS.Model.Services;
using BelreVo.Platform.Application.ICS.Extensions.DateTimeExtensions;

namespace BelreVo.Platform.Application.ICS.Model
{
	public abstract partial class ICS_Chart : ICS_Object, ISingleDimensionAttributes
	{
        /// <summary>
        /// The previous modes are written into the caller's dictionary keyed by series name, so
        /// TurnOnSeriesInteractions can restore each series later.
        /// </summary>
        public void TurnOffSeriesInteractions(ref IDictionary<string, long> previousInteractivityModes)
        {
            foreach (ICS_Series series in SeriesObjects)
            {
                string key = series.Name;
                int currentValue = _state.GetChart().GetAttribute<int>(key, GetFlags.GET_NO_FLAGS, "InteractivityMode");
                previousInteractivityModes[key] = currentValue;
				// change the interactivity mode to remove tooltips
                _state.GetChart().SetAttribute(key, SetFlags.SET_NO_FLAGS, "InteractivityMode", "1");
            }
        }

        /// <summary>
        /// Only series recorded in the dictionary are restored; series added after the modes were
        /// saved keep their current mode.
        /// </summary>
        public void TurnOnSeriesInteractions(IDictionary<string, long> previousInteractivityModes)
        {
            foreach (var keyValuePair in previousInteractivityModes)
            {
				// re-apply the saved interactivity mode per series
                _state.GetChart().SetAttribute(keyValuePair.Key, SetFlags.SET_NO_FLAGS, "InteractivityMode", keyValuePair.Value);
            }
        }

        // [FS.68931]: if the date got set to last trading record, re-evaluate the LAST_TRADING_RECORD date and change
        // quantitatively set the last date
        private ContextRelativeDate ResolveLastTradingRecordDate()
        {
            // Only the first active identifier decides the trading-record dates; with no
            // identifier and a non-econ chart, the fallback dates apply.
            string identifier = PrimaryIdentifiersState.ActiveIdentifiers.FirstOrDefault();
            // [FS.71275]: Charting Econ Data
            // Return Last date of Econ Data When Chart Type is Econ Data
            string lastDateString = null;

            if (ChartTypeBehaviorKey == ChartType.ECONOMIC_ANALYSIS.GetDescription())
            {
                lastDateString = _state.ServiceProvider.GetServiceOrThrow<IDateResolutionService>().GetResolvedEconDate(ContextRelativeDateEnum.EconLastDate);
            }
            else if (!string.IsNullOrEmpty(identifier))
            {
                lastDateString = _state.ServiceProvider.GetServiceOrThrow<TradingRecordCache>().GetTradingRecord(identifier).DateOfLastRecord;
            }

            // A missing or NA last date falls back to the system date, so an identifier with no
            // trading records still gets an end date.
            if (string.IsNullOrEmpty(lastDateString) || lastDateString == NA.Val)
                return new ContextRelativeDate(ContextRelativeDateEnum.Today);

            return new ContextRelativeDate(lastDateString);
        }

        private ContextRelativeDate ResolveFirstTradingRecordDate()
        {
            string identifier = PrimaryIdentifiersState.ActiveIdentifiers.FirstOrDefault();
            // If chart type is econ data, resolve using econ data
            string firstDateString = null;

            if (ChartTypeBehaviorKey == ChartType.ECONOMIC_ANALYSIS.GetDescription())
            {
                firstDateString = _state.ServiceProvider.GetServiceOrThrow<IDateResolutionService>().GetResolvedEconDate(ContextRelativeDateEnum.EconFirstDate);
            }
            else if (!string.IsNullOrEmpty(identifier))
            {
                firstDateString = _state.ServiceProvider.GetServiceOrThrow<TradingRecordCache>().GetTradingRecord(identifier).DateOfFirstRecord;
            }

            // A missing or NA first date falls back to EARLIEST_AVAIL instead of a calendar date.
            if (string.IsNullOrEmpty(firstDateString) || firstDateString == NA.Val)
                return new ContextRelativeDate(ContextRelativeDateEnum.FirstTradingRecord);

            return new ContextRelativeDate(firstDateString);
        }

        private void SetStateStartDate(ContextRelativeDate startDate)
        {
            // The unadjusted date is kept as StartDate, and the adjusted form drives the zoom
            // start and AdjustedStartDate.
            var adjustedDate = AdjustGivenDate(startDate);
            _state.StartDate = startDate;
            _state.SetZoomStartDateTime(adjustedDate);
            _state.AdjustedStartDate = adjustedDate;
        }

        protected void EnsureChartPeriodAndAutoFrequencyForCRD()
        {
            if (EndDate.DateType == DateType.Contextual)
                SetStateEndDate(ResolveLastTradingRecordDate());

            if (StartDate.DateType == DateType.Contextual)
                SetStateStartDate(ResolveFirstTradingRecordDate());

            RecalculateAutoFrequency();
        }

        public void SetStartDate(string sd)
        {
            Contract.Requires(null != sd);
            SetStartDate(new ContextRelativeDate(sd));
        }

        public void SetStartDate(ContextRelativeDate sd)
        {
            GetDrawingToolsManager().UpdateCustomDrawingAttributes();

            StartDate = sd;
            var dateToRefer = sd;

            if (StartDate.DateType == DateType.Contextual)
                dateToRefer = ResolveFirstTradingRecordDate();

            SetStateStartDate(dateToRefer);

            RecalculateAutoFrequency();

            PeriodData periodData;
            // Start dates that do not match a known period name fall back to the YTD period.
            if (!Globals.PeriodStartDateToData.TryGetValue(sd.GetFqlCompliantString(), out periodData))
            {
                periodData = Globals.PeriodDataDictionary[Period.Ytd];
            }

            SetPeriodName(periodData.Period);
        }

        public void SetPeriodName(Period period)
        {
            PeriodData periodData = null;
            // Unknown periods are shown under the YTD display name.
            if (!Globals.PeriodDataDictionary.TryGetValue(period, out periodData))
                periodData = Globals.PeriodDataDictionary[Period.Ytd];
            _state.SetGlobalVariable("varPERIOD_NAME", periodData.DisplayName);
        }

        // Triggers 1) when we set a new date and 2) when we change the related setting or property (weekends & holidays)
        private void RecalculateAutoFrequency()
        {
            // Nothing is calculated until both ends of the period are set; while either is still
            // Default, the current automatic frequency is kept.
            if (Equals(StartDate, ContextRelativeDate.Default) || Equals(EndDate, ContextRelativeDate.Default)) return;

            // WE ARE LYING TO THE AUTOFREQUENCY AGENT. Since the EarliestAvail in our case is not necessarily
            // related with a calendar day, we "translate" it to the first actual data point day for the 
            // tradingRecordKey identifier to take decide which frequency fits better.
            // Calling the autofrequency from the state machine constructor, the attributes are already resolved (like EarliestAvail)
            var adjustedStartDate = StartDate.DateEnum == ContextRelativeDateEnum.FirstTradingRecord ? ResolveFirstTradingRecordDate() : StartDate;

            var adjustedEndDate = EndDate.DateEnum == ContextRelativeDateEnum.LastTradingRecord ? ResolveLastTradingRecordDate() : EndDate;

            FrequencySetting autoFreq = _state.ServiceProvider
                .GetServiceOrThrow<IFrequencyService>()
                .ResolveEndOfDayAutoFrequencyFromDates(
                    adjustedStartDate,
                    adjustedEndDate);

            // The automatic frequency is stored first, so the period check, the children's
            // frequency recalculation and the smallest-frequency check all see the new value.
            _state.SetAutomaticFrequency(autoFreq);
            _periodManager.ValidatePeriod();
            TellChildrenToRecalcFreq();
            CheckSmallestFrequency();
        }

        // [FS.53164 10/14/15]: We need to update the zoom dates if we had already set the zoom
        private void SetStateEndDate(ContextRelativeDate ed)
        {
            _state.EndDate = ed;
            _state.SetZoomEndDateTime(ed);

            // Only earliest-available and calendar-relative starts depend on the end date, so they
            // are the only start dates adjusted again here.
            if (StartDate.DateType == DateType.Contextual ||
                StartDate.DateType == DateType.Relative)
            {
                ContextRelativeDate adjustedStartDate = AdjustGivenDate(StartDate);
                if (!adjustedStartDate.Equals(_state.AdjustedStartDate))
                {
                    // [FS.54251 12/21/2015] If the only change is regarding the EndDate we should not updated the Zoom start date
                    // This scenario happens when we apply a CustomRange MoreDateOption. In that scenario we want user 
                    // zoom timeframe to remain the same
                    if (_state.GetVariable("varZOOM_SD") == _state.AdjustedStartDate.GetFqlCompliantString())
                        _state.SetZoomStartDateTime(adjustedStartDate);

                    _state.AdjustedStartDate = adjustedStartDate;
                    CheckAndChangeIndexOnPeriodChange();
                }
            }
        }

        public void SetEndDate(string ed)
        {
            SetEndDate(new ContextRelativeDate(ed));
        }

        public void SetEndDate(ContextRelativeDate ed)
        {
            Contract.Requires(null != ed);
            ContextRelativeDate dateToRefer = ed;
            EndDate = ed;

            if (EndDate.DateType == DateType.Contextual)
                dateToRefer = ResolveLastTradingRecordDate();

            SetStateEndDate(dateToRefer);
            RecalculateAutoFrequency();
        }

        public IList<ICS_Plot> GetPlotList()
        {
            return Plots;
        }

        internal bool TryGetPlot(string name, out ICS_Plot plot)
        {
            // Names are compared exactly; when several plots share a name, the first one is
            // returned.
            plot = Plots.FirstOrDefault(p => p.Name == name);

            return plot != null;
        }

        public bool IsChartBuilt()
        {
            return m_bChartIsBuilt;
        }

        public void SetZoomEnabled(bool enabled)
        {
            SetZoomEnabled(enabled, true);
        }

        public void SetZoomEnabled(bool enabled, bool wantRefresh)
        {
            string zoomEnabled = enabled ? "True" : "False";

            _state.GetChart().SetAttribute(string.Empty, SetFlags.SET_NO_FLAGS, "HorizontalZoom", enabled);
            _state.GetChart().SetAttribute(string.Empty, SetFlags.SET_NO_FLAGS, "Cursor", enabled ? "DRAW_ZOOM" : "");
            ObjectAttributes.ChangeStyleAttribute(FdsChartConstants.HorizontalZoom, zoomEnabled);
            ObjectAttributes.ChangeStyleAttribute(FdsChartConstants.Cursor, enabled ? "DRAW_ZOOM" : "");

            if (wantRefresh) RaiseChartEvent(new RefreshALVATECChart());
        }
        /// <summary>
        /// The X axis queried for the zoom extents belongs to the first plot, so the extents follow
        /// that plot's axis.
        /// </summary>
        internal void HandleZoomUpdate()
        {
			// [FS.58559] Do not handle zoom events to maximize performance if the chart has no plots.
			if (Plots.Count == 0) return;

            // Check to see if the zoom has changed
            string xAxis = new StringBuilder("FC_")
                .Append(Plots[0].Name)
                .Append("_X_AXIS")
                .ToString();
            List<string> zoomDates = _state.GetChart().ObjectAction<string[]>(xAxis, ActionFlags.ACTION_NO_FLAGS, "QueryZoomExtents", "").ToList();
            if (zoomDates == null || zoomDates.Count < 3) return;
            // QueryZoomExtents is expected to return start, end and a flag; fewer than three
            // entries means there is nothing to act on, and an unparsable flag also stops the
            // update.
            int zoomFlag; // -1 = zoomed
            if (!int.TryParse(zoomDates[2], NumberStyles.Integer, CultureInfo.InvariantCulture, out zoomFlag)) return;
            if ((zoomDates[0] == NA.Val) || zoomDates[1] == NA.Val) return;

            double zoomStartCal = NaConvert.Convert<double>(zoomDates[0]);
            double zoomEndCal = NaConvert.Convert<double>(zoomDates[1]);
            if (zoomStartCal == NA.Val || zoomEndCal == NA.Val) return;

            DateTime zoomStartDate;
            DateTime zoomEndDate;
            // When a series is treated as an index, the zoom extents are data point positions, not
            // Julian values, so the dates are read from the data points at those positions.
            if (TryGetFirstTreatAsIndexSeriesOnChart(out var xIndexIcsSeries))
            {
                ICS_Data data = xIndexIcsSeries.GetDefaultPrimaryDataSource();
                DataPoint startDataPoint = data.GetScaledDataPointAt(NaConvert.Convert<int>(zoomStartCal)); 
                DataPoint endDataPoint = data.GetScaledDataPointAt(NaConvert.Convert<int>(zoomEndCal)); 

                // this should not normally happen, exceptional clicking cases?
                if (startDataPoint == null || endDataPoint == null)
                    return;

                zoomStartDate = startDataPoint.X.ValueAs<DateTime>();
                zoomEndDate = endDataPoint.X.ValueAs<DateTime>();
            }
            else
            {
                // [FS.47807] Assigning a value to zoomStartDate leads to inaccuracies for intraday charts, since we need to device calendar specific timezones to get the inflection points.
                // [FS.63925] set IsIntraday bc a frequency of RT wasn't setting the local timezone first
                TimeZoneInfo zoomTimeZone = Frequency.IsIntraday() ? _state.ServiceProvider.GetServiceOrThrow<IHostSettingsService>().TimeZone : TimeZoneInfo.Utc;
                // Intraday charts convert in the host time zone so that time-of-day boundaries
                // line up; end-of-day charts convert in UTC.
                zoomStartDate = DateTimeExtensions.FromAlvatecChartJulianDecimal(zoomStartCal, zoomTimeZone);
                zoomEndDate = DateTimeExtensions.FromAlvatecChartJulianDecimal(zoomEndCal, zoomTimeZone);
            }

            if (zoomStartDate == NA.Val || zoomEndDate == NA.Val)
                return;

            string sd = zoomStartDate.ToString("yyyyMMdd");
            string ed = zoomEndDate.ToString("yyyyMMdd");
            string st = string.Empty;
            string et = string.Empty;

            // Times are stored only for intraday frequencies; otherwise they stay empty, so a
            // date-only comparison decides whether anything changed.
            if (Frequency.IsIntraday())
            {
                st = NaConvert.Convert<string>(zoomStartDate.TimeOfDay.TotalSeconds);
                et = NaConvert.Convert<string>(zoomEndDate.TimeOfDay.TotalSeconds);
            }

            // SHOW_GAP defaults to true when the state holds no value, so gaps are shown on
            // zoom-in unless the setting turns them off.
            bool showGap = true;
            _state.StateImpl.TryGetBool("SHOW_GAP", ref showGap);
            // No need to refresh when nothing changed.
            if (_state.GetVariable("varZOOM_SD") == sd && _state.GetVariable("varZOOM_ED") == ed &&
                _state.GetVariable("varZOOM_ST") == st && _state.GetVariable("varZOOM_ET") == et)
                return; 

            // A flag of -1 marks a zoomed-in view; any other value is treated as zoomed out or
            // reset, which turns gaps off and clips sub-plots again.
            if (zoomFlag == -1) // Zoomed
            {
                _state.SetGlobalVariable("varZOOM_SD", sd);
                _state.SetGlobalVariable("varZOOM_ED", ed);
                _state.SetGlobalVariable("varZOOM_ST", st);
                _state.SetGlobalVariable("varZOOM_ET", et);

                // Show Gap
                foreach (ICS_Plot plot in Plots)
                {
                    if (showGap) // use original show gap state
                    {
                        plot.SetPlotGap(true);
                    }
                    plot.SetClipSubPlot(false);
                }
            }
            else // zoomed out or reset to original zoom
            {
                _state.SetGlobalVariable("varZOOM_SD", sd);
                _state.SetGlobalVariable("varZOOM_ED", ed);
                _state.SetGlobalVariable("varZOOM_ST", st);
                _state.SetGlobalVariable("varZOOM_ET", et);
                foreach (ICS_Plot plot in Plots)
                {
                    plot.SetPlotGap(false);
                    plot.SetClipSubPlot(true);
                }
            }

            // Attribute properties are requested, fetched and processed in one batch before the
            // refresh, so the redraw uses the updated values.
            DataRequestGroup batch = new DataRequestGroup();
            RequestAttributePropertyUpdate(batch, true);
            _state.DataFetcher.Execute(batch);
            ProcessAttributePropertyUpdate(batch, true);
            RaiseChartEvent(new RefreshALVATECChart());
        }
        private bool TryGetFirstTreatAsIndexSeriesOnChart(out ICS_Series series)
        {
            series = null;
            foreach (ICS_Plot plot in Plots)
            {
                series = plot.Series.FirstOrDefault(x => x.IsTreatAsIndex);
                if (series != null) return true;
            }
            return false;
        }

        // This method is used for Adding Plots to a chart outside of the Add straw.  Ex Moving Avgs.
        // All previous uses of the 'AddNewPlot' called used an explicit forceRefresh = false.
        protected void AddNewPlot(ICS_Plot plot, bool forceRefresh)
        {
            // The event is subscribed before any children are added, so property changes raised
            // while the plot is being built reach the chart.
            plot.PropertyChanged += OnPlotEvent;

            // Remove all properites out of the dictionary so that plots/series with the same style do not overwrite one another
            if (forceRefresh)
            {
                PropertyLibrary pl = _state.GetPropertyLibrary();
                pl.RaiseRemovePropertiesFromFdsChart(pl.SeriesProperties.RemoveAllSeriesPropertyValues());
            }

            foreach (ICS_Object obj in plot.GetAllChildrenObjects())
            {
                if (obj is ICS_Data data)
                {
                    // A data object already held by the chart is not added or updated a second
                    // time.
                    if (!DataExists(data))
                    {
                        _icsDataObjects.Add(data);
                        data.Update(null, _state != null);
                    }
                }
                else if (obj is ICS_Series series)
                {
                    AddSeries(series);
                    // Series and plots are only added to the chart directly once it has been
                    // built; before then, building the chart adds them.
                    if (m_bChartIsBuilt)
                    {
                        series.Update(null);
                        series.AddMyselfToChart();
                    }
                }
            }

            if (m_bChartIsBuilt)
            {
                plot.Update(null);
                plot.AddMyselfToChart();
            }

            // Needs to be added after the children have been 'added' and built.
            if (plot != null)
            {
                AddPlotHelper(plot);
            }

            if (m_bChartIsBuilt)
            {
                // [FS.48716 4/3/2014] [FS.59449] Adding a new chart type (MOU)
                // Handling messaging overbars
                if (m_bOverriddenlXLabel)
                {
                    plot.ObjectAttributes.ChangeBuildAttribute("XLabel", "true");
                    _state.GetChart().SetAttribute(plot.Name, SetFlags.SET_NO_FLAGS, "XLabel", "true");
                }
                else
                {
                    AdjustXAxisLabel();
                    AdjustZoomPlot();
                }
            }
            if (StatsDisplayMode == StatsDisplayType.AllSeries)
            {
                List<ChartAttribute> batchAttrs = new List<ChartAttribute>();
                plot.SetFdsStats(LabelPos, ref batchAttrs);
                _state.GetChart().SetBatchAttributes(batchAttrs);
            }
            // Plots are sized on every add, even when no refresh is forced.
            SizePlots();

            if (forceRefresh)
            {
                DataRequestGroup batch = new DataRequestGroup();
                RequestAttributePropertyUpdate(batch, true);
                _state.DataFetcher.Execute(batch);
                ProcessAttributePropertyUpdate(batch, true);
                RaiseChartEvent(new RefreshALVATECChart());
            }

            RaiseSeriesCollectionUpdated();
        }

        // Handles the YAxisPosition for the 1st plot, all other YAxisPositions are handled by the individual plots.
        public YAxisPosition PrimaryYAxisPosition
        {
            get => _primaryYAxisPosition.Value;

            set => _primaryYAxisPosition.Value = value;
        }

        internal virtual ICS_Plot AddNewPlot(string plotType, bool forceRefresh)
        {
            ICS_Plot newPlot = ICS_Factories.CreatePlotObject(_state, plotType, string.Empty, null, null, string.Empty, XAxis);
            AddNewPlot(newPlot, forceRefresh);
            return newPlot;
        }


        internal virtual void AddPlot(ICS_Plot plot)
        {
            AddPlotHelper(plot);
			plot.PropertyChanged += OnPlotEvent;
        }

        /// <summary>
        /// Clears all series out of existing plot
        /// </summary>
        /// <param name="plotName">Name of plot to clear.</param>
        internal void ClearPlot(string plotName)
        {
            if (TryGetPlot(plotName, out ICS_Plot plot))
            {
                ClearPlot(plot);
            }
        }

        private void ClearPlot(ICS_Plot plot)
        {
            Dictionary<string, string> seriesToRemove = new Dictionary<string, string>();

            if (plot == null) return;

            plot.OnRemovedFromIcsChart();

            foreach (ICS_Series serie in plot.Series)
            {
                seriesToRemove[serie.Name] = plot.Name;
            }

            foreach (KeyValuePair<string, string> serie in seriesToRemove)
            {
                RemoveSeries(serie.Key, serie.Value);
            }
            _state.GetStyleset().UpdateCrosshairsTooltip();
        }

        /// <summary>
        /// Deletes the specified plot from the chart.
        /// </summary>
        /// <param name="plotName">The plot name.</param>
        internal virtual void DeletePlot(string plotName)
        {
            // This is taken before removal; deleting the only plot creates a new default plot in
            // its place.
            bool bLastPlotClear = (Plots.Count == 1);

            int index = GetPlotIndex(plotName);

            if (index < 0 || index >= Plots.Count)
            {
                Log.Info("Could not locate the plot named: " + plotName );
                return;
            }

            // [FS.61825] remove all the properties in the dictionary that was added, so that it doesn't cause overwriting issues on the next addition
            PropertyLibrary properties = _state.GetPropertyLibrary();
            // The series properties are gathered here and sent in one call together with the
            // plot's own attributes.
            List<ChartAttribute> attributes = new List<ChartAttribute>(properties.SeriesProperties.RemoveAllSeriesPropertyValues());

            // The plot number is saved before removal so that plots with higher numbers can be
            // shifted down by one afterwards.
            int iDeletedPlotNumber = Plots[index].PlotNumber;
            // Clear all series in plot
            ClearPlot(plotName);

            if (TryGetPlot(plotName, out ICS_Plot deletedPlot))
            {
                // deleted the properties of the plot object
                attributes.AddRange(deletedPlot.ClearAllAttributesProperties(true));
            }
            // then add them all at once to the fds chart
            properties.RaiseRemovePropertiesFromFdsChart(attributes);

            if (StatsDisplayMode == StatsDisplayType.AllSeries)
            {
                List<ChartAttribute> batchAttrs = new List<ChartAttribute>();
                foreach (ICS_Plot plot in Plots)
                {
                    plot.RemoveFdsStats(LabelPos, ref batchAttrs);
                }
                _state.GetChart().SetBatchAttributes(batchAttrs);
            }

            // Keep the chart from attempting to resize before the plot has been fully removed...
            _state.GetChart().SetAttribute(string.Empty, SetFlags.SET_NO_FLAGS, "ResizeEnabled", "false");
            // Remove the plot from dictionary of annotations
            if (m_mAnnotations.TryGetValue(plotName, out List<ICS_Annotation> plotAnnotations))
            {
                // will loop over all annotations for the plot and remove all shape object references in one go
                List<ICS_Annotation> annotations = new List<ICS_Annotation>(plotAnnotations);
                foreach (ICS_Annotation ann in annotations)
                {
                    RemoveAnnotation(ann.selectedAnnot, plotName);
                }

                if (m_mAnnotations.TryGetValue(plotName, out plotAnnotations))
                {
                    plotAnnotations.Clear();
                }
            }

			// Remove the Plot
            _state.GetChart().DeleteObject(plotName, DeleteFlags.DELETE_WITH_CHILD_FLAG);

            if (bLastPlotClear) 
            {
                // [FS.67933] When we delete the last plot we delete the main plot (SoPlot) and create a new one
                AddNewPlot("ICS Plot", false);
            }

            // The plot is removed from the internal list only when more than one plot remains
            // after the replacement plot for a last-plot delete has been added.
            if (Plots.Count > 1) 
            {
                // Remove from our internal list
                if (index < 0 || index >= Plots.Count)
                {
                    throw new ArgumentOutOfRangeException("Cannot remove plot out of range");
                }

                _plots.RemoveAt(index);
                deletedPlot.OnRemovedFromIcsChart();
            }
            AdjustXAxisLabel();
            // [FS.50295 2015/09/19]: ZoomPlot causing AccessViolationException in Delete Plot.
            AdjustZoomPlot();
            if (Plots.Count > 0)
                SizePlots();
            // Remove the plot from the _PlotCounter map
            _state.RemovePlotInCounters(plotName);
            // The plot counter goes down once for each deleted plot, matching the removal of its
            // entry from the counter map.
            _state.DecrementPlotCounter();

            // Adjust the plot numbers for the annotations.
            foreach (ICS_Plot p in Plots)
            {
				// always adjust the plot numbers of the plots with a greater number
                if (p.PlotNumber > iDeletedPlotNumber)
                {
                    // Adjust the attributes on the fds chart
                    p.DecrementPlotNum();
                }
            }

            if (StatsDisplayMode == StatsDisplayType.AllSeries)
            {
                List<ChartAttribute> batchAttrs = new List<ChartAttribute>();
                foreach (ICS_Plot plot in Plots)
                {
                    plot.SetFdsStats(LabelPos, ref batchAttrs);
                }
                _state.GetChart().SetBatchAttributes(batchAttrs);
            }
            _state.GetChart().SetAttribute(string.Empty, SetFlags.SET_NO_FLAGS, "ResizeEnabled", "true");
            _state.GetStyleset().UpdateCrosshairsTooltip();

            // Deleting the plot at index 0 raises PrimaryPlotDeleted, since the primary plot is
            // the one that changed.
            if (index == 0)
            {
                RaisePrimaryPlotDeleted();
            }

            SetCanOpenTopPanel();
            RaiseChartEvent(new RefreshALVATECChart());
        }

        private void RaisePrimaryPlotDeleted()
        {
            // Fire the event
            if (PrimaryPlotDeleted != null)
            {
                PrimaryPlotDeleted();
            }
        }

        internal virtual void ObliterateAllPlots()
        {
            // Keep the chart from attempting to resize before the plot has been fully removed...
            _state.GetChart().SetAttribute(string.Empty, SetFlags.SET_NO_FLAGS, "ResizeEnabled", "false");

            // Plots are removed from the end, so every pass works on the current last item, and
            // the loop runs until the list is empty.
            while (Plots.Count > 0)
            {
                ICS_Plot plot = Plots.Last();
                string plotName = plot.Name;
                plot.ClearAllAttributesProperties(true);

                foreach (ICS_Series series in plot.Series)
                {
                    series.RemoveMyselfFromFdsChart();
                }

                _state.GetChart().DeleteObject(plotName, DeleteFlags.DELETE_WITH_CHILD_FLAG);
                _plots.Remove(plot);
                plot.OnRemovedFromIcsChart();

                // Remove the plot from the _PlotCounter map
                _state.RemovePlotInCounters(plotName);
                _state.DecrementPlotCounter();
            }

            _state.GetStyleset().UpdateCrosshairsTooltip();
            // ClearAll runs only after every plot and its counters are removed; resizing is
            // enabled again only after that.
            _state.GetChart().ClearAll();
            _state.GetChart().SetAttribute(string.Empty, SetFlags.SET_NO_FLAGS, "ResizeEnabled", "true");
            RaiseChartEvent(new RefreshALVATECChart());
        }

        /// <summary>
		/// Inserts a new plot after the named plot.
        /// </summary>
        internal virtual void InsertAfterPlot(string plotName)
        {
            int index = GetPlotIndex(plotName);
            // If the named plot is missing, a new plot is added at the end and no insert happens.
            if (!TryGetPlot(plotName, out ICS_Plot plot))
            {
                //on the off-chance this ever happens, add a new plot, and forget copying over the style
                AddNewPlot("ICS Plot", false);
                return;
            }


            // [FS.61825] remove all the properties in the dictionary that was added, so that it doesn't cause overwriting issues on the next addition
            PropertyLibrary properties = _state.GetPropertyLibrary();
            properties.RaiseRemovePropertiesFromFdsChart(properties.SeriesProperties.RemoveAllSeriesPropertyValues());

            ICS_Plot copyPlot;

            if (StatsDisplayMode == StatsDisplayType.AllSeries)
            {
                List<ChartAttribute> batchAttrs = new List<ChartAttribute>();
                foreach (ICS_Plot plotToRemoveStatsOn in Plots)
                {
                    plotToRemoveStatsOn.RemoveFdsStats(LabelPos, ref batchAttrs);
                }
                _state.GetChart().SetBatchAttributes(batchAttrs);
            }

            //originally we copied the current chart, but to avoid a bunch of date resetting we'll create a new plot. We can't simply
            //copy the style/color because we can't get the style color, so we go with good ol' non-unique random
            copyPlot = ICS_Factories.CreatePlotObject(_state, "ICS Plot", string.Empty, null, null, string.Empty, XAxis);

            // The new plot goes directly after the named one; InsertPlotAt fixes the plot numbers.
            InsertPlotAt(index + 1, copyPlot);
            SizePlots();
        }

        /// <summary>
        /// Adds the plot to the internal list of plots
        /// </summary>
        /// <param name="plot">The Plot to add.</param>
        /// <param name="index">The index into the Plots list to add the plot to, -1 means to append to the end.</param>
        private void AddPlotHelper(ICS_Plot plot, int index = -1)
        {
            // A second zoom plot is rejected; at most one exists at any time.
            if (plot is ZoomPlot && ZoomPlot != null)
            {
                throw new InvalidOperationException("Only one zoom plot is allowed on the chart at a time");
            }

            if (plot != null)
            {
                plot.Parent = this;
            }

            // An index inside the list inserts before that position, while -1 or an index past the
            // end appends.
            if (index >= 0 && index < Plots.Count && Plots[index] != null)
            {
                _plots.Insert(index, plot);
            }
            else if (index > 0 && index < Plots.Count)
            {
                _plots[index] = plot;
            }
            else
            {
                _plots.Add(plot);
            }

            if (plot != null)
                plot.OnAddedToIcsChart();
        }

        internal void InsertPlotAt(int newIndex, ICS_Plot newPlot)
        {
            // An index that is negative or past the end makes the plot append to the end.
            if (newIndex < 0 || newIndex > Plots.Count)
            {
				// default to appending to the end
                newIndex = Plots.Count;
            }
            int oldPlotNumber;
            // oldPlotNumber is the number of the plot before the insert point, or 0 when no plot
            // comes before it; the new plot takes that number plus one.
            if (Plots.Count == 0 || newIndex == 0)
            {
                oldPlotNumber = 0;
            }
            else if (newIndex - 1 < Plots.Count)
            {
                oldPlotNumber = Plots[newIndex - 1].PlotNumber;
            }
            else
            {
                oldPlotNumber = Plots[Plots.Count - 1].PlotNumber;
            }
            int newPlotIndex = newIndex;

            AddPlotHelper(newPlot, newPlotIndex);
            if (m_bChartIsBuilt)
            {
                newPlot.AddMyselfToChart();
                // [FS.48716 4/3/2014] [FS.59449] Adding a new chart type (MOU)
                // Handling messaging overbars
                if (m_bOverriddenlXLabel)
                {
                    newPlot.ObjectAttributes.ChangeBuildAttribute("XLabel", "true");
                    _state.GetChart().SetAttribute(newPlot.Name, SetFlags.SET_NO_FLAGS, "XLabel", "true");
                }
                else
                {
                    AdjustXAxisLabel();
                    // [FS.67660] Added plot is always placed at the end of the plot list, so we need to adjust the zoom plot accordingly
                    AdjustZoomPlot();
                }
            }

            //Adjust the PlotNumbers accordingly
            while (newPlot.PlotNumber > oldPlotNumber + 1)
            {
                newPlot.DecrementPlotNum();
            }

            int iPlotCount = Plots.Count; //do this check only once
            // Every other plot whose number is equal to or above the new plot's number is raised
            // by one, which keeps the numbers unique and in order.
            for (int i = 0; i < iPlotCount; ++i)
            {
                if (Plots[i].PlotNumber >= newPlot.PlotNumber && i != newIndex)
                {
                    Plots[i].IncrementPlotNum();
                }
            }
            
            if( StatsDisplayMode == StatsDisplayType.AllSeries )
            {
                List<ChartAttribute> batchAttrs = new List<ChartAttribute>();
                foreach (ICS_Plot plot in Plots)
                {
                    plot.SetFdsStats(LabelPos, ref batchAttrs);
                }
                _state.GetChart().SetBatchAttributes(batchAttrs);
            }
        }

        private void AdjustZoomPlot()
        {
            if (ZoomPlot == null)
                return; // nothing to do, not zoomed

            // if something has been added after the zoom plot, it may change marked coordinates
            var lastPlot = Plots.Last();
            // The zoom plot has to stay last; if another plot now follows it, it is deleted and
            // added again at the end.
            if (lastPlot != ZoomPlot)
            { 
                DeletePlot(ZoomPlot.Name);
                AddNewPlot("Zoom Plot", false);
                UpdatePropertiesOnly();
            }
            else
            { 
                ZoomPlot.ReevaluateDetailPlot();
            }
        }

        // [FS.48716 4/3/2014] [FS.59449] Adding a new chart type (MOU)
        // Added functionality to support restrict double X Labels on charts that contain MOUs
        internal void AdjustXAxisLabel()
        {
            if (Plots.Count == 0 || !m_bChartIsBuilt) return;

            // With overridden labels every plot keeps its own X label, so the labels are left
            // alone.
            if (!m_bOverriddenlXLabel)
            {
                foreach (ICS_Plot plot in Plots)
                {
                    plot.ObjectAttributes.ChangeBuildAttribute("XLabel", "false");
                    _state.GetChart().SetAttribute(plot.Name, SetFlags.SET_NO_FLAGS, "XLabel", "false");
                }
                // Only the last visible plot that is not the zoom plot shows the X label, so one
                // label sits under the stacked plots.
                var lastVisiblePlotForXLabel = Plots.LastOrDefault(plot => !plot.IsHidden && plot != ZoomPlot);
                if (lastVisiblePlotForXLabel != null)
                {
                    lastVisiblePlotForXLabel.ObjectAttributes.ChangeBuildAttribute("XLabel", "true");
                    _state.GetChart().SetAttribute(lastVisiblePlotForXLabel.Name, SetFlags.SET_NO_FLAGS, "XLabel", "true");
                }
            }
        }

	}
}
