/*
 * Wraps a yield curve spread plot overlord. The base plot proxy is built on the overlord's Serf,
 * while spread mode and the series the spread is taken against are bound from the overlord itself.
 * Changing the mode is done on the model thread.
 */
using System.Threading.Tasks;

using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Model.ChartTypes.YieldCurve;

namespace BelreVo.Platform.Application.ICS.Model.Proxies
{
    /// <summary>
    /// A proxy class for Spread plots.
    /// </summary>
    public class SpreadPlotProxy : PlotProxy
    {
        private readonly YieldCurveSpreadPlotOverlord _plot;
        private readonly BoundProperty<SpreadMode> _spreadMode;
        private readonly BoundProperty<string> _spreadAgainstSeriesName;

        /// <summary>
        /// The base class receives plotOverlord.Serf, not the overlord; _plot keeps the overlord so
        /// the spread settings can be read and written on it.
        /// </summary>
        public SpreadPlotProxy(YieldCurveSpreadPlotOverlord plotOverlord,
            ICoordinator coordinator,
            IProxyFactory proxyFactory)
            : base(plotOverlord.Serf, coordinator, proxyFactory)
        {
            this._plot = plotOverlord;
            this._spreadMode = this.BindProperty<SpreadMode>("SpreadMode", plotOverlord);
            this._spreadAgainstSeriesName = this.BindProperty<string>("SpreadAgainstSeriesName", plotOverlord);
        }

        public SpreadMode SpreadMode { get { return this._spreadMode.Value; } }

        public string SpreadAgainstSeriesName { get { return this._spreadAgainstSeriesName.Value; } }

        public Task SetSpreadModeAsync(SpreadMode newMode)
        {
            // Setting the mode and calling Update on the serf's chart parent run in one action on
            // the model thread. The update therefore runs after the new mode is in place.
            return this.NonChartDirtyActionOnModelThread(() => { this._plot.SpreadMode = newMode; this._plot.Serf.ChartParent.Update(); });
        }
    }
}
