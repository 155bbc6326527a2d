/*
 * Plot view model for the spread chart's main plot; it keeps the base behaviour but does not allow
 * the plot to be deleted or new series to be added.
 */
using BelreVo.Platform.Application.ICS.Core;
using System;

namespace BelreVo.Platform.Application.ICS.Application.Panes.PlotOptions
{
    /// <summary>
    /// Spread chart specific plot view model
    /// </summary>
    internal sealed class SpreadChartPlotViewModel : PlotViewModel
    {
        internal SpreadChartPlotViewModel(IServiceProvider services, PlotOptionsViewModel parent, Model.Proxies.PlotProxy plot)
            : base(services, parent, plot)
        {
        }

        public override bool CanDelete => false;

        public override bool CanAddSeries => false;
    }
}
