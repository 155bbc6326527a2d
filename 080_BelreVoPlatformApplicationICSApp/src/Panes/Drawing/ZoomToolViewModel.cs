using System;
using System.Threading.Tasks;

using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.Drawings;
using BelreVo.Platform.Application.ICS.Model;
using BelreVo.Platform.Application.ICS.Model.Proxies;

namespace BelreVo.Platform.Application.ICS.Application.Panes.Drawing
{
    /// <summary>
    /// View model for the zoom tool component of the drawing tool palette.
    /// </summary>
    public class ZoomToolViewModel : DrawingToolViewModel
    {
        /// <summary>
        /// Caches whether zoom plotting is enabled.
        /// </summary>
        private readonly BoundProperty<bool> _zoomPlotEnabled;

        /// <summary>
        /// Controller State
        /// </summary>
        private readonly ControllerStateWrapper _state;

        /// <summary>
        /// True if the underlying source allows zoom mode, otherwise false.
        /// </summary>
        private readonly bool _supportsZoomPlot; 

        /// <summary>
        /// Gets a value indicating whether the attached source allows zoom mode.
        ///   True when the source supports zoom mode, otherwise False.
        /// </summary>
        public bool SupportsZoomMode
        {
            get { return _supportsZoomPlot; }
        }

        /// <summary>
        /// Initializes a new instance of the ZoomToolViewModel class.
        /// </summary>
        /// <param name="services">Specifies an instance of IServiceProvider for querying services.</param>
        /// <param name="toolManager">Specifies an instance of DrawingToolManagerProxy that manages the current tool selection.</param>
        /// <param name="chart">Specifies an instance of ChartProxy used to access zoom plotting state.</param>
        public ZoomToolViewModel(IServiceProvider services, DrawingToolManagerProxy toolManager, ChartProxy chart)
            : base(services, toolManager, DrawingTools.Zoom, chart)
        {
            // Read once at construction, so a source whose zoom support changes later keeps the
            // original answer for the life of this view model.
            _supportsZoomPlot = chart.SupportsZoomPlot();
            _state = new ControllerStateWrapper(Services.GetService<State>(), services.GetServiceOrThrow<IStaticResourceManager>());
            _zoomPlotEnabled = BindProperty<bool>("ZoomPlotEnabled", chart);
            
            // Plot zoom state can change outside this tool, so IsActive is recomputed whenever the
            // bound chart property changes.
            _zoomPlotEnabled.ValueChanged += (_, __) => IsActive = ComputeIsActive();
            // IsActive is recomputed once initialization completes; on fault or cancellation the
            // continuation is skipped and IsActive keeps its earlier value.
            Services.GetServiceOrThrow<ICoordinator>().ContinueOnUI(
                EnsureInitializedAsync(),
                () => IsActive = ComputeIsActive(),
                TaskContinuationOptions.OnlyOnRanToCompletion);
        }

        /// <summary>
        /// Computes the state of the IsActive property based on the type of zoom (line or plot),
        /// if the source supports zoom mode and if zoom plotting is enabled.
        /// </summary>
        /// <returns>Returns a value indicating whether the zoom tool should be active.</returns>
        protected override bool ComputeIsActive()
        {
            // Plot zoom is active only when the source supports it and the controller is in plot
            // mode; in every other case the base rule decides.
            if (SupportsZoomMode && _state.ZoomType == ZoomType.ZoomPlot)
            {
                return _chart.ZoomPlotEnabled;
            }

            return base.ComputeIsActive();
        }

        /// <summary>
        /// Toggles the state of zoom plotting if not zoom mode is line.
        /// </summary>
        /// <returns>Returns a task that encapsulates the asynchronous toggling of zoom plot mode.</returns>
        public override Task ToggleActiveAsyncTask()
        {
            // Same test as ComputeIsActive, so toggling and the active state always agree on which
            // path applies.
            if (SupportsZoomMode && _state.ZoomType == ZoomType.ZoomPlot)
            {
                // Flips the chart's plot zoom to the opposite of its current state; the bound
                // property change then refreshes IsActive.
                return _chart.ZoomPlotEnabled
                    ? _chart.DisableZoomPlotAsync()
                    : _chart.EnableZoomPlotAsync();
            }

            return base.ToggleActiveAsyncTask();
        }
    }
}
