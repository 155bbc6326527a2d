using System;
using BelreVo.Platform.Application.ICS.Application.FdsChart;
using BelreVo.Platform.Application.ICS.Application.IcsChart;
using BelreVo.Platform.Application.ICS.Application.Toolbars.TopToolbars.SpreadChartTopToolbar;
using BelreVo.Platform.Application.ICS.Model.Proxies;


using System.Diagnostics.CodeAnalysis;


namespace BelreVo.Platform.Application.ICS.Application.ChartApplication
{
    /// <summary>
    /// Chart type view model for spread charts.
    /// </summary>
    public class SpreadChartTypeViewModel : ChartTypeViewModel
    {
        /// <summary>
        /// Constructor.
        /// </summary>
        /// <param name="services">Root services</param>
        /// <param name="engine">Engine for communication with DLL</param>
        /// <param name="clEngine">Chartlist engine for communication with the DLL.</param>
        /// <param name="chart">Chart proxy</param>
        /// <param name="fdsChartVm">Handle to FDS Chart</param>
        public SpreadChartTypeViewModel(IServiceProvider services, EngineProxy engine, ChartlistEngineProxy clEngine, SpreadChartProxy chart, FdsChartViewModel fdsChartVm)
            : base(services)
        {
            // clEngine is not checked for null here; it is passed straight on to the toolbar.
            if (engine == null)
                throw new ArgumentNullException(nameof(engine));

            if (chart == null)
                throw new ArgumentNullException(nameof(chart));

            // The canvas is built before the toolbar here, while the price chart type does the
            // reverse.
            this.Canvas = IcsChartViewModel.CreateViewModel(services, chart, fdsChartVm);
            this.TopToolbar = new SpreadChartTopToolbarViewModel(chart, engine, clEngine, services);
        }
    }
}
