namespace BelreVo.Platform.Application.ICS.Model
{
    using Core;
    using General;
    using log4net;
    using System;
    using System.Collections.Generic;
    using System.Diagnostics.Contracts;
    using System.Linq;

    using BelreVo.Platform.Application.ICS.Utilities;
    using Model.ChartBasicObjects.Data;
    using Model.ChartBasicObjects.Series;
    using Model.Services;
    using Drawings;
    using Drawings.ConfigurationOptions;
    using BelreVo.Interop.WelleDorUnicode;

    /// <summary>
    /// Represents a <see cref="DrawingSeries"/> that is described by two points.
    /// </summary>
    public abstract class TwoPointDrawingSeries : DrawingSeries, IMovableSeries
    {
        /// <summary>
        /// Instance of log4net to use for logging.
        /// </summary>
        private static readonly ILog Log = LogManager.GetLogger(typeof(TwoPointDrawingSeries));

        /// <summary>
        /// Observable property controlling if the two point series should extend to the full range.
        /// </summary>
        protected ObservableProperty<bool> _isExtended;

        /// <summary>
        /// Gets the series pinned for this drawing tool.
        /// </summary>
        public string PinnedSeries
        {
            get { return ((TwoPointTickerBasedDrawingData)DrawingData).PinnedSeries; }
        }

        /// <summary>
        /// Gets or sets a value indicating whether the drawing series is extended to the entire chart.
        /// </summary>
        public bool IsExtended
        {
            get { return _isExtended.Value; }
            set { _isExtended.Value = value; }
        }

        /// <summary>
        /// Determines whether the two point drawing series is valid.
        /// </summary>
        /// <returns>A bool value indicating <c>true</c> if yes, otherwise <c>false</c>.</returns>
        public abstract bool IsValid ();

        /// <summary>
        /// Determines whether the two point drawing series is interactable.
        /// </summary>
        /// <returns>A bool value indicating <c>true</c> if yes, otherwise <c>false</c>.</returns>
        protected abstract bool IsInteractable ();

        /// <summary>
        /// Gets the active draw style based on IsExtended.
        /// </summary>
        protected abstract IcsDrawStyle ActiveDrawStyle { get; }

        /// <summary>
        /// Creates the data series, and adds it to the primary data source.
        /// </summary>
        /// <param name="xAttrs">List of date attributes.</param>
        protected void CreateData(IList<string> xAttrs)
        {
            var tickerData = (TwoPointTickerBasedDrawingData)DrawingData;

            var v1 = tickerData.FirstValue;
            var v2 = tickerData.SecondValue;

            // We only support bar/line data for drawing tools right now. Since we don't support point and
            // figure or candle and ohlc charts here, we will only have 1 date series (x-values).
            var dateSeries = _state.GetSeriesCollection().getDateSeries();

            // Create the data series and add it in. Even though the data series is going to be replace in UpdateModel()
            // we still need to create dummy data so that Chart can plot the draw tools in the correct scale
            var series = _state.ServiceProvider.GetServiceOrThrow<ISeriesLibrary>()
                .CreateDateValueSeries(dateSeries.getSeriesId(), "Value", string.Empty, string.Empty, false, false,
                       DataType.Float, tickerData.GetDateDataType(), Attributes.GetAttrsAsDictionary(xAttrs),
                       Attributes.GetAttrsAsDictionary(GetValueAttributes()));

            // The data object is bound to the series' primary data source, the same source
            // UpdateModel later reads back through GetDefaultPrimaryDataSource.
            var icsData = ICS_Factories.CreateDataObject(_state,
                series.PrimaryDataSourceReference.DataSource, Name, this.XAxis, false);

            // Exactly two points are made, first then second, which is the order UpdateModel and
            // UpdateDrawingData depend on when they read indices 0 and 1.
            var dataPoints = new List<DataPoint>
                {
                    new DataPoint(tickerData.UtcFirstDateTime, v1),
                    new DataPoint(tickerData.UtcSecondDateTime, v2)
                };

            icsData.ReplaceAllDataPoints(dataPoints);
            // The 2 here passes through to that call unexplained; it is kept exactly as it is.
            this.SetChildForDrawingToolsOnlyBecauseThisIsATerribleHack(2, icsData);
        }

        /// <summary>
        /// Updates region after it has been moved.
        /// </summary>
        /// <param name="args">Additional info about drop</param>
        public virtual void SeriesMoved(SeriesDropEventArgs args)
        {
            var tickerData = (TwoPointTickerBasedDrawingData)DrawingData;
            // An empty or null pinned series unpins the tool; in that case the axis is left where
            // it is and only the model and tooltip are refreshed.
            tickerData.PinnedSeries = args.PinnedSeries;
            if (!string.IsNullOrEmpty(tickerData.PinnedSeries))
            {
                // The axis has to be corrected before UpdateModel reads values back from the
                // chart, so the values are read on the pinned series' axis.
                FixAxis();
            }

            UpdateModel();
            UpdateTooltip(true);
        }

        internal override SeriesMenuInfo GetMenuInfo()
        {
            var menuInfo = base.GetMenuInfo();

            menuInfo.IsExtended = IsExtended;
            menuInfo.SupportsStrech = SupportsDataExtended();
            return menuInfo;
        }

        /// <summary>
        /// Determines whether this is a ticker based tool.
        /// </summary>
        /// <returns>A <see cref="bool"/> value indicating <c>true</c> if yes, otherwise <c>false</c>.</returns>
        public override bool IsTickerBasedTool()
        {
            return true;
        }

        /// <summary>
        /// Returns the type of SeriesDrawingToolType the series is.
        /// </summary>
        /// <returns>DrawingToolSeriesType</returns>
        public override SeriesDrawingToolType SeriesBasedToolType()
        {
            return SeriesDrawingToolType.NotSeries;
        }

        /// <summary>
        /// Updates the model.
        /// </summary>
        public virtual void UpdateModel()
        {
            // Get the primary data and make sure it's valid
            var primaryData = GetDefaultPrimaryDataSource();
            if (primaryData == null)
            {
                Log.Warn(string.Format("Failed to update TwoPointDrawingSeries' {0} model because it has bad data", this.Name));
                return;
            }

            // Query x axis value
            var x = _state.GetChart().GetAttribute<List<object>>(primaryData.X.Name, GetFlags.GET_NO_FLAGS,
                "Value");

            // Both dates are read by index 0 and 1 below, so fewer than two x values would leave
            // no complete pair; the update is abandoned with a warning rather than throwing.
            if (x == null || x.Count < 2)
            {
                Log.Warn(string.Format("TwoPointDrawingSeries {0} failed to update because the chart returned a bad datesVector", this.Name));
                return;
            }


            var zone = TimeZoneInfo.Utc;
            // Intraday dates are denormalized in the host's time zone, while every other frequency
            // uses UTC, so the same chart value can map to different DateTime values depending on
            // frequency.
            if (_state.GetIcsChart().Frequency.Type == FrequencyType.Intraday)
            {
                zone = _state.ServiceProvider.GetServiceOrThrow<IHostSettingsService>().TimeZone;
            }
            var flag = ((TwoPointTickerBasedDrawingData)DrawingData).GetDateDataType().GetAttribute<FdsChartAddFlagAttribute>().Flag;
            // The flag comes from the drawing data's date type, so the conversion back to DateTime
            // uses the same encoding that CreateData registered the date series with.
            var xVals = x.DenormalizeDateTimeValues(flag, zone).Select(value => value.Convert<DateTime>()).ToList();

            // Query y axis value
            var y = _state.GetChart().GetAttribute<List<object>>(primaryData.Y.Name, GetFlags.GET_NO_FLAGS,
                "Value");

            // Only y is checked against two entries; the loop below indexes xVals by y's count, so
            // it relies on the chart returning x and y vectors of the same length.
            if (y == null || y.Count < 2)
            {
                Log.Warn(string.Format("TwoPointDrawingSeries {0} failed to update because the chart returned a bad values vector", this.Name));
                return;
            }

            var newDataPoints = new List<DataPoint>(y.Count);

            for (var i = 0; i < y.Count; i++)
            {
                newDataPoints.Add(new DataPoint(xVals[i], y[i]));
            }
            
            // The primary data is replaced before UpdateDrawingData runs, which lets the stored
            // points and the drawing data hold the same two dates and values once both finish.
            primaryData.ReplaceAllDataPoints(newDataPoints);
            this.UpdateDrawingData(xVals, y);
        }

        /// <summary>
        /// Updates the drawing data with new values.
        /// </summary>
        /// <param name="utcDates">The UTC dates.</param>
        /// <param name="values">The values.</param>
        protected void UpdateDrawingData(IList<DateTime> utcDates, IList<object> values)
        {
            var tickerData = (TwoPointTickerBasedDrawingData)this.DrawingData;
            // Only the first two entries are used as the tool's two points; any further entries
            // stay in the primary data but are not kept in the drawing data.
            var firstValue = values[0].Convert<double>();
            var secondValue = values[1].Convert<double>();

            tickerData.FirstValue = firstValue;
            tickerData.SecondValue = secondValue;
            tickerData.UtcFirstDateTime = utcDates[0];
            tickerData.UtcSecondDateTime = utcDates[1];
            this.UpdateTooltip(true);
        }

        /// <summary>
        /// Toggle extended (aka extended lines for trend, etc).
        /// </summary>
        public void ToggleExtended()
        {
            if (!SupportsDataExtended())
            {
                return;
            }

            ToggleDataExtended();
            // The user attribute is written after the toggle so that it matches the new IsExtended
            // value, as the ToggleDataExtended remarks require.
            ObjectAttributes.ChangeUserAttribute("ExtendLine", IsExtended ? FdsChartConstants.True : FdsChartConstants.False);

            // create chart options attribute string
            var chartOptions = new List<ConfigurationOption>(DrawingData.GetConfigurationOptions());
            ApplyConfigurationOptionsAttributesToFdsChart(chartOptions);
            // A refresh is raised because the changed options would otherwise not be drawn until
            // the chart refreshes for some other reason.
            _state.GetIcsChart().RaiseChartEvent(new RefreshALVATECChart());
        }

        /// <summary>
        /// Called when pinned series has changed axis.
        /// </summary>
        public void OnPinnedSeriesChangedAxis()
        {
            // Callers must only call this for a pinned tool; FixAxis queries the axis binding of
            // the pinned series by its name.
            Contract.Requires(!string.IsNullOrEmpty(((TwoPointTickerBasedDrawingData)DrawingData).PinnedSeries));
            FixAxis();
        }

        /// <summary>
        /// Called when this Series has laid-out and the axis has been determined.  Used to fix-up axis placement
        /// and move any data if necessary.
        /// </summary>
        public override void CorrectAxisPlacement()
        {
            var data = (TwoPointTickerBasedDrawingData)DrawingData;
            if (!string.IsNullOrEmpty(data.PinnedSeries))
            {
                FixAxis();
                // The model is refreshed after the axis changes so that the stored values reflect
                // the values as read on the new axis.
                UpdateModel();
            }
        }

        /// <summary>
        /// Called when this Series has laid-out and the axis has been determined.  Used to fix-up axis placement
        /// and move any data if necessary.  Doesn't call <see cref="UpdateModel"/> if there is a difference.
        /// </summary>
        /// <remarks>This method is specifically intended for when <see cref="CorrectAxisPlacement"/> will not invoke
        /// Chart to refresh itself.  This typically happens when the axis is undefined and we are, in fact, setting 
        /// the axis for the very first time.</remarks>
        public override void CorrectAxisPlacementNoTranslate()
        {
            var tickerData = (TwoPointTickerBasedDrawingData)DrawingData;
            if (!string.IsNullOrEmpty(tickerData.PinnedSeries))
            {
                // A pinned name that no longer resolves to a series is skipped without any change
                // to the axis state.
                var pinnedSeries = _state.GetIcsChart().GetSeries(tickerData.PinnedSeries);
                if (pinnedSeries != null)
                {
                    SetAxisStateFrom(pinnedSeries);
                }
            }
        }

        /// <summary>
        /// Called when the chart has moved.  Used to move the values if pinned.
        /// </summary>
        public void OnChartMovedAxis()
        {
            var twoPointData = (TwoPointTickerBasedDrawingData)DrawingData;

            // If this series is pinned, we need to move the values to the right so they don't get pushed
            if (!string.IsNullOrEmpty(twoPointData.PinnedSeries))
            {
                var pinnedVal = new List<double> { twoPointData.FirstValue, twoPointData.SecondValue };
                var icsData = GetDefaultPrimaryDataSource();

                // The stored values are pushed back onto the chart's y data so the chart move does
                // not shift a pinned tool's prices; UpdateModel then reads them back in.
                _state.GetChart().ObjectAction(icsData.Y.Name, ActionFlags.ACTION_NO_FLAGS, "Replace", pinnedVal);
            }

            UpdateModel();
        }

        /// <summary>
        /// Constructor.
        /// </summary>
        /// <param name="state">Current chart wide state</param>
        /// <param name="data">Data to use for drawing (i.e. drawing type)</param>
        /// <param name="drawStyle">Draw style to use</param>
        protected TwoPointDrawingSeries(ICS_State state, BaseDrawingData data, IcsDrawStyle drawStyle)
            : base(state, data, DataGroupTransitionScaffolding.CreateEmptyDataGroupDoNotUse(), string.Empty, data.Name, null, string.Empty, drawStyle)
        {
            _isExtended = CreateProperty("IsExtended", false);
        }
        
        /// <summary>
        /// Applies ConfigurationOptions data into the FDS chart.
        /// </summary>
        protected override void ApplyConfigurationOptionsDataToFdsChart()
        {
            var tickerData = (TwoPointTickerBasedDrawingData)DrawingData;
            // The dates and values lists are built in the same first-then-second order, so each
            // index pairs a date with its own value.
            var pinnedVal = new List<double> { tickerData.FirstValue, tickerData.SecondValue };
            var pinnedDate = new List<DateTime> { tickerData.UtcFirstDateTime, tickerData.UtcSecondDateTime };
            var icsData = GetDefaultPrimaryDataSource();

            var newDataPoints = new List<DataPoint>(pinnedVal.Count);
            for (var i = 0; i < pinnedVal.Count; i++)
            {
                newDataPoints.Add(new DataPoint(pinnedDate[i], pinnedVal[i]));
            }
            icsData.ReplaceAllDataPoints(newDataPoints);
        }

        /// <summary>
        /// Actual work of fixing the axis.
        /// </summary>
        private void FixAxis()
        {
            var tickerData = (TwoPointTickerBasedDrawingData)DrawingData;

            // Only fix the axis if this series actually needs to be moved  if the axis is different than the pinned axis.
            var thisAxis = _state.GetChart().ObjectAction<string>(tickerData.PinnedSeries, ActionFlags.ACTION_NO_FLAGS,
                                                                  "QueryAxisBinding", "2");
            var thatAxis = _state.GetChart().ObjectAction<string>(Name, ActionFlags.ACTION_NO_FLAGS,
                                                                  "QueryAxisBinding", "2");
            // Nothing is done when both series are already bound to the same axis, so repeat calls
            // cause no refresh or translation.
            if (thisAxis != thatAxis)
            {
                var chart = _state.GetChart();

                // This is an absolutely terrible kind of hack but unfortunately we do not have a choice
                // since TranslateToAxis resizes the membership forcefully and we absolutely need to do several things
                // WITHOUT movement, 
                chart.ForceSynchronousRefresh();
                // The synchronous refresh has to run before the translate, as the comment above
                // explains; reordering them lets the translation move the data.
                chart.ObjectAction(Name, ActionFlags.ACTION_NO_FLAGS, "TranslateToAxis", thisAxis);

                // Make sure this series is on the same side as the pinned series
                chart.SetAttribute(Name, SetFlags.SET_NO_FLAGS, "OnYAxis",
                    chart.GetAttribute<string>(tickerData.PinnedSeries, GetFlags.GET_NO_FLAGS, "OnYAxis"));
            }
        }

        /// <summary>
        /// Initializes the drawing series.
        /// </summary>
        protected void InitDrawingSeries()
        {
            SetSeriesAutoColorIndex(0);

            // Add user drawing cvars
            var initUserAttributes = new List<string>()
                        {
                            "InLegend=False",
                            FdsChartUtilities.GenerateAttributeString(DrawingSeries.FdsChartDefaultFrequencyAttribute.Key, DrawingSeries.FdsChartDefaultFrequencyAttribute.Value),
                            "DrawStyle=" + ActiveDrawStyle.GetFdsChartDrawStyleCastedToIntToString(),
                            "AdjustAxes=False",
                            "SysPickable=False",
                            "SeriesQuickLabel=False"
                        };
            
            // Interactivity attributes are added only for interactable subclasses; all others keep
            // the non-pickable defaults listed above.
            if (IsInteractable())
            {
                initUserAttributes.Add("InteractivityMode=-1");
                initUserAttributes.Add("ReferenceLineIsInteractable=True");
            }

            // Set this explicitly so we can use the smart defaults in FDS Chart.
            if (IsExtended)
            {
                initUserAttributes.Add("ExtendLine=True");
            }

            // Subclass extras are added before the attributes are stored and before CreateData,
            // which also uses this list for the date series attributes.
            SetExtraAttributes(initUserAttributes);
            ObjectAttributes.SetUserAttributes(initUserAttributes);

            // Auto axis is turned off before the data is created, presumably so the dummy points
            // do not rescale the chart; the init attributes also set AdjustAxes to False.
            IsAutoAxis = false;

            CreateData(initUserAttributes);

            UpdateTooltip();
        }

        /// <summary>
        /// Indicates whether the two point series supports extended.  Override this method if it does.
        /// </summary>
        /// <returns>A bool value indicating <c>true</c> if yes, otherwise <c>false</c>.</returns>
        protected virtual bool SupportsDataExtended()
        {
            return false;
        }

        /// <summary>
        /// Toggles the extended state of the data.
        /// </summary>
        /// <remarks>
        /// Remember to use change ExtendLine objectattribute to appropriate values.
        /// </remarks>
        protected virtual void ToggleDataExtended()
        {
            // nop;
        }

        /// <summary>
        /// Gets the value series list of attributes.
        /// </summary>
        /// <returns>
        /// The value series attribute string list.
        /// </returns>
        protected virtual IList<string> GetValueAttributes()
        {
            // Values are formatted with two decimal places unless a subclass overrides this.
            return new List<string>
                    {
                        "Format=#.2F",
                    };
        }
    }
}
