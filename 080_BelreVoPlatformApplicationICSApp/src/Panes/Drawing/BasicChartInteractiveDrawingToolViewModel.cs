/*
 * Binds a chart interaction drawing tool to the shared drawing tool view model; it adds no state
 * or behaviour and passes all four constructor arguments straight to the base.
 */
using System;
using BelreVo.Platform.Application.ICS.General.Drawings;
using BelreVo.Platform.Application.ICS.Model.Proxies;

namespace BelreVo.Platform.Application.ICS.Application.Panes.Drawing {
    public sealed class BasicChartInteractiveDrawingToolViewModel
        : DrawingToolViewModel {
        public BasicChartInteractiveDrawingToolViewModel(
            IServiceProvider services, DrawingToolManagerProxy toolManager,
            DrawingTools tool, ChartProxy chart) :
            base(services, toolManager, tool, chart) { }
    }
}
