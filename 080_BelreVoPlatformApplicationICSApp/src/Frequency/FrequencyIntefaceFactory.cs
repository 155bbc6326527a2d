/*
 * Static helpers that build the series and chart frequency selector view models, passing the
 * proxies and service provider straight to their constructors; the series selector also receives a
 * chart proxy.
 */
using System;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Model.Proxies;

namespace BelreVo.Platform.Application.ICS.Application.Frequency
{
    public static class FrequencyIntefaceFactory
    {
        public static SeriesFrequencySelectorViewModel CreateSeriesFrequencySelector(SeriesProxy series, ChartProxy chart, IServiceProvider services)
        {
            return new SeriesFrequencySelectorViewModel(series, chart, services);
        }

        public static ChartFrequencySelectorViewModel CreateChartFrequencySelector(ChartProxy chart, IServiceProvider services)
        {
            return new ChartFrequencySelectorViewModel(chart, services);
        }

    }
}
