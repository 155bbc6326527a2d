/*
 * Options for the zoom tool: choose between zoom-plot mode and the plain zoom tool. Whether the
 * current chart supports zoom plot is read once at construction. The checkbox can only start true
 * when the chart supports zoom plot and the stored state already says ZoomPlot. ApplyAsync writes
 * the choice into the controller state, saves application state, and has the engine re-apply the
 * zoom type.
 */
using System;
using System.Threading.Tasks;
using BelreVo.Platform.Application.ICS.Application.Infrastructure;
using BelreVo.Platform.Application.ICS.Application.Services;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.Drawings;
using BelreVo.Platform.Application.ICS.Model;

namespace BelreVo.Platform.Application.ICS.Application.Panes.Drawing.ZoomTool
{
    public class ZoomToolOptionsViewModel : DrawingToolOptionsViewModel
    {
        private readonly ControllerStateWrapper _state;
        private readonly ObservableProperty<bool> _isZoomPlotMode;
        private readonly bool _supportsZoomPlotMode;

        public bool IsZoomPlotMode
        {
            get { return _isZoomPlotMode.Value; }
            set { _isZoomPlotMode.Value = value; }
        }

        public bool SupportsZoomPlotMode
        {
            get { return _supportsZoomPlotMode; }
        }

        public ZoomToolOptionsViewModel(IServiceProvider services) : base(services)
        {
            // Captured once; a later switch of the current chart does not update this flag.
            _supportsZoomPlotMode = Services.GetService<IChartingApplication>()
                .ShellViewModel.ChartApplication.Engine.CurrentChartProxy.SupportsZoomPlot();
            _state = new ControllerStateWrapper(
                Services.GetService<State>(),
                Services.GetServiceOrThrow<IStaticResourceManager>());

            _isZoomPlotMode = CreateProperty(
                "IsZoomPlotMode",
                SupportsZoomPlotMode && _state.ZoomType == ZoomType.ZoomPlot);
        }

        public override Task ApplyAsync()
        {
            // Falls back to ZoomTool whenever zoom plot is unsupported, even if IsZoomPlotMode was
            // set to true.
            _state.ZoomType = SupportsZoomPlotMode && IsZoomPlotMode 
                ? ZoomType.ZoomPlot : ZoomType.ZoomTool;

            // The save is started but not awaited; the returned task is the engine's re-apply.
            Services.GetServiceOrThrow<IApplicationService>().SaveApplicationStateAsync();

            return Services.GetService<IChartingApplication>().ShellViewModel.ChartApplication.Engine.ReApplyZoomType();
        }
    }
}
