using System;
using BelreVo.Platform.Application.ICS.Application.FdsChart;
using BelreVo.Platform.Application.ICS.Application.IcsChart;
using BelreVo.Platform.Application.ICS.Application.Toolbars.TopToolbars.PriceChartTopToolbar;
using BelreVo.Platform.Application.ICS.Model.Proxies;


using System.Diagnostics.CodeAnalysis;


namespace BelreVo.Platform.Application.ICS.Application.ChartApplication
{
    /// <summary>
    /// Chart type view model for price charts.
    /// </summary>
    public class PriceChartTypeViewModel : ChartTypeViewModel
    {
        /// <summary>
        /// Constructor.
        /// </summary>
        /// <param name="services">Root services</param>
        /// <param name="engine">Engine for communication with DLL</param>
        /// <param name="clEngine">Chartlist engine for communication with the DLL.</param>
        /// <param name="chart">Chart proxy</param>
        /// <param name="fdsChartVm">Handle to FDS Chart</param>
        public PriceChartTypeViewModel(IServiceProvider services, EngineProxy engine, ChartlistEngineProxy clEngine, PriceChartProxy chart, FdsChartViewModel fdsChartVm)
            : base(services)
        {
            // Only engine and chart are checked for null. clEngine and fdsChartVm are passed on
            // unchecked.
            if (engine == null)
                throw new ArgumentNullException(nameof(engine));

            if (chart == null)
                throw new ArgumentNullException(nameof(chart));

            // The toolbar is built before the canvas, the reverse of the spread chart type.
            this.TopToolbar = new PriceChartTopToolbarViewModel(chart, engine, clEngine, services);
            this.Canvas = IcsChartViewModel.CreateViewModel(services, chart, fdsChartVm);
        }
    }
}
