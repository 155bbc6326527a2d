namespace BelreVo.Platform.Application.ICS.Application.ChartApplication
{
    using BelreVo.Platform.Application.ICS.Application.FdsChart;
    using BelreVo.Platform.Application.ICS.Application.IcsChart;
    using BelreVo.Platform.Application.ICS.Application.Toolbars.TopToolbars.YieldCurveChartTopToolbar;
    using BelreVo.Platform.Application.ICS.Model.Proxies;
    using System;
    using System.Diagnostics.Contracts;

    /// <summary>
    /// A view model for the yield curve chart type.
    /// </summary>
    public class YieldCurveChartTypeViewModel: ChartTypeViewModel
    {
        /// <summary>
        /// Creates and instance of the YieldCurveChartTypeViewModel.
        /// </summary>
        public YieldCurveChartTypeViewModel(
            IServiceProvider services,
            EngineProxy engine,
            ChartlistEngineProxy clEngine,
            YieldCurveChartProxy chart,
            FdsChartViewModel alvatecChartVm)
            : base(services)
        {
            // clEngine and alvatecChartVm are not checked and are passed on as given, so null
            // reaches the canvas and toolbar unchanged.
            Contract.Requires(null != engine);
            Contract.Requires(null != chart);

            // The canvas is built before the toolbar; both wrap the same chart proxy, so they work
            // on one chart instance.
            Canvas = IcsChartViewModel.CreateViewModel(services, chart, alvatecChartVm);
            TopToolbar = new YieldCurveTopToolbarViewModel(chart, engine, clEngine, services);
        }
    }
}
