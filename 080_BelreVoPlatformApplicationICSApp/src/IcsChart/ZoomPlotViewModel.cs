/*
 * Keeps a zoom-slider plot and the chart's horizontal zoom bar in step in both directions. Once
 * the chart proxy finishes initializing, the plot's axes are set up as a slider and the proxy's
 * extents are pushed to the chart; they are pushed again each time pending operations finish. When
 * the user drags or cancels a zoom, the chart's extents are read back as strings, turned into data
 * point components and stored through the ZoomExtents property, which also forwards them to the
 * proxy. Whether positions are indexes or data values follows the x data presenter of the first
 * series, and extents outside that data are reset to its ends. A drag flag set on zoom start and
 * cleared on update or cancel stops outgoing refreshes from fighting the user mid-drag.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using System.Threading.Tasks;
using BelreVo.Platform.Application.ICS.Application.FdsChart;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Model;
using BelreVo.Platform.Application.ICS.Model.Drawings;
using BelreVo.Platform.Application.ICS.Model.HorizontalZoom;
using BelreVo.Platform.Application.ICS.Model.Proxies;
using BelreVo.Platform.Application.ICS.Model.Services;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Utilities;
using BelreVo.Interop.WelleDorUnicode;
using ZoomExtents = BelreVo.Platform.Application.ICS.Model.HorizontalZoom.ZoomExtents;

namespace BelreVo.Platform.Application.ICS.Application.IcsChart
{
    /// <summary>
    /// ViewModel which handles FDSChart zoom extent updates and communications
    /// </summary>
    public class ZoomPlotViewModel : IcsPlotViewModel
    {
        /// <summary>
        /// Proxy the extents are read from at initialization and written to on every assignment of
        /// ZoomExtents.
        /// </summary>
        readonly ZoomPlotProxy _zoomPlot;
        /// <summary>
        /// Local copy of the current extents; it holds its default until OnInitialized copies the
        /// proxy's value.
        /// </summary>
        ZoomExtents _zoomExtents;

        /// <summary>
        /// State set when dragging the zoom bar
        /// </summary>
        bool _isZoomDragging;

        /// <summary>
        /// Initializes a new instance of the <see cref="ZoomPlotViewModel"/> class.
        /// </summary>
        /// <param name="plot">The plot.</param>
        /// <param name="chartProx">The chart prox.</param>
        /// <param name="chartParentVM">The ChartParentVM.</param>
        public ZoomPlotViewModel(ZoomPlotProxy plot, ChartProxy chartProx, IcsChartViewModel chartParentVM, IServiceProvider services)
            : base(plot, chartProx, chartParentVM, services)
        {
            this._zoomPlot = plot;
            // Listeners are hooked before initialization finishes, so zoom events that arrive
            // early already reach this view model; Dispose unhooks them.
            this.HookOrUnhookChartListeners(isHooking:true);
            // OnInitialized runs on the UI thread only if EnsureInitializedAsync completes
            // successfully; on a fault or cancellation the axes are never configured and no
            // extents are pushed.
            Services.GetServiceOrThrow<ICoordinator>().ContinueOnUI(chartProx.EnsureInitializedAsync(), this.OnInitialized, TaskContinuationOptions.OnlyOnRanToCompletion);
        }

        private void OnInitialized()
        {
            var wrapper = Services.GetServiceOrThrow<IChartWrapper>();
            // Axis name built from the FC_{0}_Y_AXIS pattern with this plot's Name; it receives
            // the grid, label and tick settings below, separately from XAxisName.
            var xAxisName = string.Format("FC_{0}_Y_AXIS", Name);
            // XAxisName is turned into the zoom slider region with zooming enabled, and its grids
            // and ticks are hidden.
            wrapper.SetAttribute(XAxisName, SetFlags.SET_NO_FLAGS, "ZoomSliderRegion", "True");
            wrapper.SetAttribute(XAxisName, SetFlags.SET_NO_FLAGS, "ZoomEnabled", "True");
            wrapper.SetAttribute(XAxisName, SetFlags.SET_NO_FLAGS, "MajorGrid", Boolean.FalseString);
            wrapper.SetAttribute(XAxisName, SetFlags.SET_NO_FLAGS, "MinorGrid", Boolean.FalseString);
            wrapper.SetAttribute(XAxisName, SetFlags.SET_NO_FLAGS, "Grid", Boolean.FalseString);
            wrapper.SetAttribute(XAxisName, SetFlags.SET_NO_FLAGS, "Ticks", Boolean.FalseString);
            wrapper.SetAttribute(xAxisName, SetFlags.SET_NO_FLAGS, "MajorGrid", Boolean.FalseString);
            wrapper.SetAttribute(xAxisName, SetFlags.SET_NO_FLAGS, "MinorGrid", Boolean.FalseString);
            wrapper.SetAttribute(xAxisName, SetFlags.SET_NO_FLAGS, "Grid", Boolean.FalseString);
            wrapper.SetAttribute(xAxisName, SetFlags.SET_NO_FLAGS, "Label", Boolean.FalseString);
            wrapper.SetAttribute(xAxisName, SetFlags.SET_NO_FLAGS, "Ticks", Boolean.FalseString);
            // Plot-level settings: a right margin of 15 and no legend.
            wrapper.SetAttribute(this.Name, SetFlags.SET_NO_FLAGS, "RightMargin", 15);
            wrapper.SetAttribute(this.Name, SetFlags.SET_NO_FLAGS, "Legend", Boolean.FalseString);
            // HorizontalZoom is set with DestroyedOnClear on an empty object name; Dispose sets
            // the same attribute back to False.
            wrapper.SetAttribute(string.Empty, SetFlags.DestroyedOnClear, "HorizontalZoom", "True");
            // The proxy's extents are copied before RefreshZoomExtents, which validates and
            // normalizes this value before sending it to the chart.
            _zoomExtents = _zoomPlot.ZoomExtents;
            this.RefreshZoomExtents();
            // Subscribed only after the first refresh, so later refreshes happen each time pending
            // operations drop to false.
            _hasPendingOperations.ValueChanged += HasPendingOperationsOnValueChanged;
        }

        private void HookOrUnhookChartListeners(bool isHooking)
        {
            if(isHooking)
            {
                FdsChartWrapper.ZoomUpdate += this.ChartOnZoomUpdate;
                FdsChartWrapper.ZoomStart += this.ChartOnZoomStart;
                FdsChartWrapper.CancelMode += this.ChartOnCancelMode;
            }
            else
            {
                FdsChartWrapper.ZoomUpdate -= this.ChartOnZoomUpdate;
                FdsChartWrapper.ZoomStart -= this.ChartOnZoomStart;
                FdsChartWrapper.CancelMode -= this.ChartOnCancelMode;
            }
        }

        private void ChartOnCancelMode(object sender, CancelModeEventArgs cancelModeEventArgs)
        {
            // Only a cancelled horizontal zoom is handled; other cancel types leave the drag flag
            // and the extents untouched.
            if (cancelModeEventArgs.CancelType == "HORIZONTAL_ZOOM")
            {
                // The drag flag is cleared before reading the chart back, so the read-back extents
                // and later refreshes are no longer suppressed.
                this.ZoomDragEnd();
                this.RecalculateZoomExtents();
            }
        }

        private void ChartOnZoomStart(object sender, EventArgs e)
        {
            // From here until ZoomUpdate or a HORIZONTAL_ZOOM cancel, RefreshZoomExtents returns
            // without touching the chart.
            this.ZoomDragStart();
        }

        public ZoomExtents ZoomExtents
        {
            get { return _zoomExtents; }
            set 
            { 
                // The field is set before the proxy call, so the getter returns the new extents at
                // once; the task returned by SetZoomExtentsAsync is not awaited here.
                _zoomExtents = value;
                _zoomPlot.SetZoomExtentsAsync(value);
            }
        }

        private void HasPendingOperationsOnValueChanged(object sender, ValueChangedEventArgs<bool> e)
        {
            // Refreshes only when the value becomes false, i.e. when pending operations have
            // finished.
            if (!e.NewValue)
            {
                RefreshZoomExtents();
            }
        }

        private void ZoomDragStart()
        {
            _isZoomDragging = true;
        }

        private void ZoomDragEnd()
        {
            _isZoomDragging = false;
        }

        private void ChartOnZoomUpdate(object sender, EventArgs eventArgs)
        {
            // A zoom update ends the drag, then the chart's final extents are read back and
            // stored.
            ZoomDragEnd();
            RecalculateZoomExtents();
        }

        private AddFlags GetDataType()
        {
            // Gives ADD_NO_FLAGS when there is no series or the first series has no data
            // presenters; otherwise the first presenter's data type, which drives date
            // normalization and denormalization.
            return !Series.Any() || !Series.First().DataPresenters.Any() ? AddFlags.ADD_NO_FLAGS : Series.First().DataPresenters.First().DataType;
        }

        /// <summary>
        /// Update the FDSChart with the current extent of the Parent Plot
        /// </summary>
        public void RefreshZoomExtents()
        {
            //Don't apply values back to the zoom plot while the zoom bar is being dragged
            if(_isZoomDragging)
            {
                return;
            }
            // The chart is refreshed synchronously first, so validation reads the current mirrored
            // data.
            FdsChartWrapper.ForceSynchronousRefresh();
            // May replace out-of-bounds ends through SetZoomExtents, so ZoomExtents is read again
            // after this call.
            this.ValidateZoomExtents();
            // Begin and end are each converted to the chart's form and then to strings, giving the
            // two-element array SetZoomExtents expects.
            var normalizedExtents = new[] { this.NormalizeZoomExtents(this.ZoomExtents.ZoomExtentBegin).ToString(), this.NormalizeZoomExtents(this.ZoomExtents.ZoomExtentEnd).ToString() };
            this.FdsChartWrapper.ObjectAction(this.XAxisName, ActionFlags.ACTION_OBJECT_APPEND, "SetZoomExtents", (object) normalizedExtents);
        }

        /// <summary>
        /// Validate the existing zoom extents against the mirrored data and reset them if they are out of bounds
        /// </summary>
        private void ValidateZoomExtents()
        {
            // Positions only, begin first; index 0 and 1 are replaced independently below.
            var extents = new List<DataPointComponent> {ZoomExtents.ZoomExtentBegin.Position, ZoomExtents.ZoomExtentEnd.Position};

            bool rTooperated = false;
            FdsChartDataPresenter xDataPresenter = GetXChildOfMirrorSeries();
            // ShouldResetZoomExtent returns false when no x presenter or no usable data is found,
            // so the resets below run only where that check found data.
            if(ShouldResetZoomExtent(extents[0]))
            {
                var initialValue =  xDataPresenter.Data.First().ToString();
                var normedValue = DataPointComponentFactory.CreateDataPointComponent(value: (double) 0,type:DataType.Float);
                // Index data resets the begin to 0.0; value data resets it to the first data
                // value, denormalized.
                extents[0] = xDataPresenter.TreatDataAsIndexValues ? (DataPointComponent) normedValue :  DenormalizeZoomExtents(new[] { initialValue }).First();

                rTooperated = true;
            }
            if (ShouldResetZoomExtent(extents[1]))
            {
                string lastValue = xDataPresenter.Data.Last().ToString();
                // For index data the end becomes the last index, e.g. 50 points give 49.0.
                var normedValue = DataPointComponentFactory.CreateDataPointComponent(value: (double)xDataPresenter.DataCount-1,type:DataType.Float);
                extents[1] = xDataPresenter.TreatDataAsIndexValues ? (DataPointComponent) normedValue : DenormalizeZoomExtents(new[] { lastValue }).First();
                rTooperated = true;
            }
            // Nothing is written back when both ends were in bounds.
            if(rTooperated)
            {
                // Writes through SetZoomExtents so the proxy receives the corrected ends too, then
                // redraws the chart.
                SetZoomExtents(extents.ToArray());
                FdsChartWrapper.Refresh();
            }
        }

        /// <summary>
        /// Check if this extent needs to be reset because it is out of bounds
        /// </summary>
        /// <param name="extent"></param>
        /// <returns></returns>
        private bool ShouldResetZoomExtent(DataPointComponent extent)
        {
            FdsChartDataPresenter xMirrorChild = GetXChildOfMirrorSeries();
            if (xMirrorChild == null)
            {
                return false;
            }
            // Data is copied once so the checks below and the first and last values all read the
            // same snapshot.
            object[] data = xMirrorChild.Data.ToArray();
            // With no data, or data that is all NA, there are no bounds to check, so the extent is
            // kept.
            if (!data.Any() || data.IsNaList() )
            {
                return false;
            }

            // If data is index based and this extent is a date extent it's already out of bounds
            if (xMirrorChild.TreatDataAsIndexValues)
            {
                // Index-based data can't hold a date or date-time position, so such an extent is
                // always reset.
                if (extent.Type == DataType.Date || extent.Type == DataType.DateTime)
                    return true;
            }

            // If data is NOT index based but this extent is index based it's out of bounds
            if (!xMirrorChild.TreatDataAsIndexValues)
            {
                // Likewise, an extent that is not a date or time cannot sit on value-based date
                // data and is reset; on numeric value data it is judged by the bounds below.
                if (extent.Type != DataType.Date && extent.Type != DataType.DateTime
                    && xMirrorChild.DataType != AddFlags.ADD_INT_DATA && xMirrorChild.DataType != AddFlags.ADD_FLOAT_DATA)
                    return true;
            }

            // If the target Extent is out of bounds the data mirror has had it's ends changed
            DataPointComponent dataBegins = CreateDataPointComponent(data.First());
            // Bounds are the first and last data values, denormalized the same way as extents; for
            // example with data 10 to 90, an extent of 5 or 95 is reset and 50 is kept.
            DataPointComponent dataEnds = CreateDataPointComponent(data.Last());

            // Both bounds are converted to the extent's own value type so the CompareTo calls
            // below compare like with like.
            var minFdsValue = NaConvert.ChangeType(dataBegins.Value, extent.Value.GetType());
            var maxFdsValue = NaConvert.ChangeType(dataEnds.Value, extent.Value.GetType());
            // If either bound can't be converted, the extent is kept rather than reset.
            if (NA.Val == minFdsValue || NA.Val == maxFdsValue)
            {
                return false;
            }
            return extent.Value.CompareTo(minFdsValue) < 0 || extent.Value.CompareTo(maxFdsValue) > 0;
        }

        private DataPointComponent CreateDataPointComponent(object fdsChartNormalizedValue)
        {
            // Uses GetService rather than GetServiceOrThrow for the host time zone.
            var hostTimezoneInfo = Services.GetService<IHostSettingsService>().TimeZone;
            AddFlags dataType = GetXChildOfMirrorSeries().DataType;
            var singleElementArray = new[] { fdsChartNormalizedValue };
            // The value is denormalized with the x presenter's data type and host time zone, then
            // wrapped as a component of that same type.
            return DataPointComponentFactory.CreateDataPointComponent(FdsChartUtilities.DenormalizeDateTimeValues(singleElementArray, dataType, hostTimezoneInfo).First(), dataType);
        }

        /// <summary>
        /// Returns the X data presenter of the mirrored series
        /// </summary>
        /// <returns></returns>
        private FdsChartDataPresenter GetXChildOfMirrorSeries()
        {
            // The first series is the mirrored series; every lookup starts from it.
            IcsSeriesViewModel mirrorSeries = Series.FirstOrDefault();
            if (mirrorSeries == null || mirrorSeries.Name == null)
            {
                return null;
            }
            // New connected presenters are created on each call, so callers that need the
            // presenter more than once call this again.
            var seriesPresenter = FdsChartSeriesPresenter.CreateConnectedPresenter(Services, mirrorSeries.Name);
            if (seriesPresenter == null || string.IsNullOrEmpty(seriesPresenter.XDataChildName))
            {
                return null;
            }
            // The x data child of the mirrored series; null from any step above means the callers
            // skip their work.
            return FdsChartDataPresenter.CreateConnectedPresenter(Services, seriesPresenter.XDataChildName);
        }

        /// <summary>
        /// Translate the current extents from the chart to the Plot and call SetZoomExtents
        /// </summary>
        /// 
        /// <remarks>
        /// Update the CBC framework for changes to Zoom extents done by the user through FDSChart controls (drag & resize)
        /// </remarks>
        private void RecalculateZoomExtents()
        {
            // Asks the chart for the zoom bar's current extents as strings.
            string[] extents = FdsChartWrapper.ObjectAction<string[]>(XAxisName, ActionFlags.ACTION_OBJECT_APPEND, "QueryZoomExtents", "");
            FdsChartDataPresenter xChild = GetXChildOfMirrorSeries();

            // Without an x presenter or a chart answer the stored extents stay unchanged.
            if (xChild == null || extents == null)
            {
                return;
            }
            IEnumerable<DataPointComponent> zoomExtentsValues = null;
            if (xChild.TreatDataAsIndexValues)
            {
                // For index data both strings are parsed straight to doubles and kept as Float
                // positions.
                zoomExtentsValues = new DataPointComponent[] { DataPointComponentFactory.CreateDataPointComponent(NaConvert.Convert<double>(extents[0]), DataType.Float), DataPointComponentFactory.CreateDataPointComponent(NaConvert.Convert<double>(extents[1]), DataType.Float) };
            }
            else
            {
                // For value data the strings are denormalized; Take(2) ignores any further entries
                // and ToArray forces the deferred query.
                zoomExtentsValues = DenormalizeZoomExtents(extents).Take(2).ToArray();
            }
            // Extents are stored only when exactly two values came back.
            if (zoomExtentsValues.Count() == 2)
            {
                SetZoomExtents(zoomExtentsValues.ToArray());
            }
        }

        /// <summary>
        /// Sets the current plot zoom extent. Call when changing the zoom extents manually (pickers or drag and drop)
        /// </summary>
        internal void SetZoomExtents(DataPointComponent[] extentsValues)
        {
            var xMirrorChild = GetXChildOfMirrorSeries();
            IEnumerable<object> data = xMirrorChild.Data;
            DataPointComponent fromPoint; 
            DataPointComponent toPoint;
            // The two extra points handed to ZoomExtents are the second and second-to-last data
            // positions.
            if (xMirrorChild.TreatDataAsIndexValues)
            {
                double pointsRemaining = data.Count() - 2.0;
                fromPoint = DataPointComponentFactory.CreateDataPointComponent(1.0,type:DataType.Float);
                // With index data of 50 points this gives 1.0 and 48.0.
                toPoint = DataPointComponentFactory.CreateDataPointComponent(pointsRemaining,type:DataType.Float);
            }
            else
            {
                // With fewer than two points, FirstOrDefault falls back to an empty string.
                fromPoint = CreateDataPointComponent(data.Skip(1).FirstOrDefault(string.Empty));
                int dataCount = data.Count();
                // Fewer than two points also give an empty string for the end.
                toPoint = CreateDataPointComponent(dataCount >= 2 ? data.ElementAt(dataCount - 2) : string.Empty);
            }
            // Assigning through the property also forwards the new extents to the proxy.
            this.ZoomExtents = new ZoomExtents(extentsValues, fromPoint, toPoint);
        }

        /// <summary>
        /// Normalizes the en/unix dates to FDSChart format
        /// </summary>
        private object NormalizeZoomExtents(ZoomExtent denormalizedExtents)
        {
            Contract.Requires(denormalizedExtents != null);
            var xChild = GetXChildOfMirrorSeries();
            object resultValue;
            
            // A stuck extent takes its value from GetStickyValue over the current x data before
            // any other rule.
            if (denormalizedExtents.IsStuck && xChild != null)
            {
                resultValue = denormalizedExtents.GetStickyValue(xChild.Data, xChild.TreatDataAsIndexValues);
            }
            else if (xChild != null && xChild.TreatDataAsIndexValues)
            {
                // For index data the raw position is sent to the chart unchanged.
                resultValue = denormalizedExtents.Position.Value;
            }
            else
            {
                switch (denormalizedExtents.Position.Type)
                {
                    case DataType.Date:
                    case DataType.DateTime:
                    {
                        TimeZoneInfo hostTimeZone = Services.GetServiceOrThrow<IHostSettingsService>().TimeZone;
                        // Dates go through the host time zone and GetDataType, the first series'
                        // first presenter, not the x presenter.
                        resultValue = FdsChartUtilities.NormalizeDateTimeValues(new[] {denormalizedExtents.Position.Value}, GetDataType(), hostTimeZone).First();
                        break;
                    }
                    case DataType.Enum:
                    case DataType.Float:
                    case DataType.Int:
                    case DataType.String:
                        // Enum, float, int and string positions are sent as their string form; any
                        // other type throws ArgumentOutOfRangeException.
                        resultValue = denormalizedExtents.Position.Value.ToString();
                        break;
                    default:
                        throw new ArgumentOutOfRangeException();
                }
            }
            return resultValue;
        }

        /// <summary>
        /// Denormalizes data dates to en/unix format
        /// </summary>
        private IEnumerable<DataPointComponent> DenormalizeZoomExtents(IEnumerable<string> unresolvedExtents)
        {
            AddFlags type = GetDataType();
            // Date, time, date-time and bool data are denormalized through DenormalizeDate; any
            // other type builds the component straight from the string.
            if (type == AddFlags.ADD_DATE_DATA || type == AddFlags.ADD_TIME_DATA || type == AddFlags.ADD_DATETIME_DATA || type == AddFlags.ADD_BOOL_DATA)
            {
                // The query is deferred, so denormalization runs only when the caller enumerates
                // it.
                return from unresolvedExtent in unresolvedExtents select DataPointComponentFactory.CreateDataPointComponent(DenormalizeDate(unresolvedExtent), type);
            }
            return from unresolvedExtent in unresolvedExtents select DataPointComponentFactory.CreateDataPointComponent(unresolvedExtent, type);
        }

        private object DenormalizeDate(string normedDate)
        {
            TimeZoneInfo hostTimeZone = Services.GetServiceOrThrow<IHostSettingsService>().TimeZone;
            // Converts one chart string to a value using the first series' data type and the host
            // time zone.
            return FdsChartUtilities.DenormalizeDateTimeValues(new[] { normedDate }, GetDataType(), hostTimeZone).First();
        }

        protected override void Dispose(bool isDisposing)
        {
            //The horizontal zoom gets cleared by the chart's state clear but we still need to clear the chart attribute.
            FdsChartWrapper.SetAttribute(string.Empty, SetFlags.DestroyedOnClear, "HorizontalZoom", "False");
            // The chart update is started without waiting for it.
            _chartProx.UpdateAsync();
            // Unhooking stops chart zoom events from reaching this view model after disposal.
            HookOrUnhookChartListeners(isHooking:false);
            base.Dispose(isDisposing);
        }
    }
}
