/*
 * Series options for a spread chart series. Advanced options are switched off both in the
 * constructor flag and in the GetSupportsAdvancedOptions override.
 */
using System;
using BelreVo.Platform.Application.ICS.Model.Proxies;
using BelreVo.Platform.Application.ICS.Core;

namespace BelreVo.Platform.Application.ICS.Application.Panes.PlotOptions
{
    internal class SpreadChartSeriesOptionsViewModel : SeriesOptionsViewModel
    {
        public SpreadChartSeriesOptionsViewModel(IServiceProvider services, ChartProxy chart, SeriesProxy series)
            : base(services, chart, series)
        {
            // Set in the constructor as well, so the flag is false from the start and does not
            // wait for the override to be queried.
            SupportsAdvancedOptions = false;
        }
        protected override bool GetSupportsAdvancedOptions()
        {
            return false;
        }
    }
}
