using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using BelreVo.Interop.WelleDorUnicode;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Core.Logging;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;
using BelreVo.Platform.Application.ICS.Model.Axis;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data;
using BelreVo.Platform.Application.ICS.Model.Services;
using BelreVo.Platform.Application.ICS.Utilities;
using Newtonsoft.Json;

namespace BelreVo.Platform.Application.ICS.Model
{
    /// <summary>
    /// Drawing series whose start and end points the user can drag on the chart; the dragged
    /// positions are read back from the chart and stored as UTC dates on MovableSeriesDrawingData.
    /// </summary>
    public abstract class MovableSeriesDrawingSeries : SeriesDrawingSeries, IMovableSeries
    {
        #region Attribute Key Constants

        /// <summary>
        /// Chart attribute names for the two draggable points; the same keys are written in
        /// ApplyConfigurationOptionsDataToFdsChart, read in SeriesMoved and kept out of custom
        /// attributes.
        /// </summary>
        public const string StartDatapoint = "StartDatapoint";
        public const string EndDatapoint = "EndDatapoint";

        /// <summary>
        /// Called when this series is manually moved by user.
        /// Updates the drawing data obj with the new range
        /// </summary>
        /// <param name="args">Args for the moved drop event.</param>
        public void SeriesMoved(SeriesDropEventArgs args)
        {
            // Returns null when DrawingData is not a MovableSeriesDrawingData; in that case the
            // move is logged and ignored.
            MovableSeriesDrawingData drawingData = GetMovableSeriesDrawingData();
            if (drawingData == null)
            {
                AtlasLogger.Warn("Failed to get the MovableSeriesDrawingData for moveable series: " + Name);
                return;
            }

            // get index values from chart. We request these each time to avoid sync issues with the chart.
            var startIndex = _state.GetChart().GetAttribute<double>(Name, GetFlags.GET_NO_FLAGS, StartDatapoint);
            var endIndex = _state.GetChart().GetAttribute<double>(Name, GetFlags.GET_NO_FLAGS, EndDatapoint);
            var currentChartTimezone = GetCurrentChartTimezone();
            // Gets the same object as drawingData and is used only for its date data type, which
            // selects the add flag for denormalizing.
            var dataObj = GetMovableSeriesDrawingData();
            var valuesToConvert = new List<object>();
            valuesToConvert.Add(startIndex);
            valuesToConvert.Add(endIndex);

            var fdsAddFlag = dataObj.GetDateDataType().GetAttribute<FdsChartAddFlagAttribute>().Flag;
            var convertedIndexValuesList = FdsChartUtilities.DenormalizeDateTimeValues(valuesToConvert, fdsAddFlag, currentChartTimezone).ToList();
            // Exactly one date is expected per input value, start first and end second; any other
            // count means the chart values could not be mapped.
            if (convertedIndexValuesList.Count != 2)
            {
                throw new InvalidOperationException("Unable to denormalize DateTime values.");
            }

            drawingData.UtcFirstPointDateTime = NaConvert.Convert<DateTime>(convertedIndexValuesList[0]);
            drawingData.UtcLastPointDateTime = NaConvert.Convert<DateTime>(convertedIndexValuesList[1]);
        }

        public MovableSeriesDrawingData GetMovableSeriesDrawingData()
        {
            return DrawingData as MovableSeriesDrawingData;
        }

        #endregion

        #region Overrides

        /// <summary>
        /// No data is requested or processed: the drawing's points come from user input, not from a
        /// data feed.
        /// </summary>
        public override void RequestUpdate(bool updateChildren, DataRequestGroup fqlRequests)
        {
        }

        public override void ProcessUpdate(bool updateChildren, DataRequestGroup fqlRequests)
        {
        }

        /// <summary>
        /// Returns an empty list so that changing the plot keeps the drawing's attributes.
        /// </summary>
        internal override List<ChartAttribute> ClearAllAttributesProperties(bool removeDaAttrs)
        {
            // We don't clear attributes on plot change by RNA-383077
            return new List<ChartAttribute>();
        }

        #endregion

        #region Model Update Logic

        protected MovableSeriesDrawingSeries(ICS_State state, MovableSeriesDrawingData drawingData, ICS_Series parentSeries, IcsDrawStyle drawStyle)
            : base(state, drawingData, parentSeries, drawStyle)
        {
        }

        protected MovableSeriesDrawingSeries(
            ICS_State state,
            MovableSeriesDrawingData drawingData,
            IDataGroup dataGroup,
            string seriesId,
            string seriesName,
            IList<string> daAttrs,
            string label,
            IcsDrawStyle drawStyle,
            IXAxis xAxis)
            : base(state, drawingData, dataGroup, seriesId, seriesName, daAttrs, label, drawStyle, xAxis)
        {
        }

        /// <summary>
        /// Movable series drawing series don't hold custom attributes
        /// </summary>
        protected override HashSet<string> CustomAttributeBlacklist()
        {
            // StartIndex and EndIndex are listed together with the datapoint keys so that none of
            // the point attributes are saved as custom attributes.
            var blacklist = new HashSet<string> { "StartIndex", "EndIndex", StartDatapoint, EndDatapoint };
            blacklist.UnionWith(base.CustomAttributeBlacklist());

            return blacklist;
        }

        // Daily and longer frequencies are treated as UTC; only intraday charts use the host
        // time zone to turn chart values into dates and back.
        private TimeZoneInfo GetCurrentChartTimezone()
        {
            var currentChartTimezone = TimeZoneInfo.Utc;
            if (_state.GetIcsChart().Frequency.Type == FrequencyType.Intraday)
            {
                currentChartTimezone = _state.ServiceProvider.GetServiceOrThrow<IHostSettingsService>().TimeZone;
            }
            return currentChartTimezone;
        }

        protected override void ApplyConfigurationOptionsDataToFdsChart()
        {
            // add movableward properties
            var dataObj = GetMovableSeriesDrawingData();

            var defaultDataSource = GetDefaultPrimaryDataSource();
            var currentChartTimezone = GetCurrentChartTimezone();

            //convert start index and end index
            var indexList = new List<object>
            {
                dataObj.UtcFirstPointDateTime,
                dataObj.UtcLastPointDateTime
            };
            // Saved UTC dates are turned into chart x values using the data source's own XFlags;
            // First and Last match the order of indexList.
            var indexValues = FdsChartUtilities.NormalizeDateTimeValues(indexList, defaultDataSource.XFlags, currentChartTimezone);

            var data = new Dictionary<string, string>
            {
                {StartDatapoint, indexValues.First().ToString()},
                {EndDatapoint, indexValues.Last().ToString()}
            };

            // saMoveable is set here, so the chart lets the user drag this series.
            _state.GetChart().SetAttributes(Name, SetFlags.SET_PROPERTY_FLAG | SetFlags.SET_NO_FLAGS, data);
        }

        /// <summary>
        /// this method is the first method called after the series has been added to the fds chart for seriesBasedPreAdd
        /// </summary>
        protected sealed override void SeriesBasedPostAdd()
        {
            // ParentSeries must not be null, because its data source provides the X and Y children
            // below.
            Contract.Requires(ParentSeries != null, "Movable Series Drawing Series has no parent series!");
            // Runs before SetChildren, so the start and end attributes are already on the series
            // when it is attached to the parent's data.
            ApplyConfigurationOptionsDataToFdsChart();

            ICS_Data defaultDataSource = ParentSeries.GetDefaultPrimaryDataSource();

            // The order is fixed: an empty first entry, then the parent's X series name, then its
            // Y series name.
            IList<string> childSeriesList = new List<string>
                {
                string.Empty,
                defaultDataSource.X.Name,
                defaultDataSource.Y.Name,
                };

            _state.GetChart().SetChildren(Name, childSeriesList, ChildFlags.CHILD_NO_FLAGS);

            // drawing series do not require any data, so we will just update style here.
            UpdateTooltip(false);
        }

        #endregion
    }
}
