/*
 * Builds one DateTabSeriesListEntry per editable series of the chart and, on Apply, pushes each
 * entry's frequency and three resample choices back to the chart. Entries are created once in the
 * constructor, so the list reflects the chart as it stood when the view model was made. Apply
 * starts every entry's updates together and hands back a single task covering all of them.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using System.Threading.Tasks;
using BelreVo.Platform.Application.ICS.Application.Infrastructure;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.Utilities;
using BelreVo.Platform.Application.ICS.Model.Proxies;
using BelreVo.Platform.Application.ICS.Core;

namespace BelreVo.Platform.Application.ICS.Application.Dialogs.ChartOptions
{
    public class DateTabSeriesListViewModel : ViewModelBase
    {
        private readonly ChartProxy _chartProxy;
        private readonly IList<DateTabSeriesListEntry> _entries;

        internal DateTabSeriesListViewModel( ChartProxy chart, IServiceProvider services ) 
            : base(services)
        {
            Contract.Requires( null != chart ); // Not yet localized as this is an outright coding error.
            _chartProxy = chart;
            
            _entries = new List<DateTabSeriesListEntry>();
            // Index runs across all plots rather than per plot: with two editable series in the
            // first plot and one in the second, the entries get 0, 1 and 2.
            int index = 0;
            foreach (var plot in _chartProxy.PlotProxies.Where(p => p.CanBeModifiedByUser))
            {
                foreach (var series in plot.Series.Where(s => s.IsEditable))
                {
                    _entries.Add( new DateTabSeriesListEntry( series, plot, _chartProxy, index++, services ) );
                }
            }
        }

        public IEnumerable<DateTabSeriesListEntry> Entries => _entries;
        public bool DisplayResample => _chartProxy.ChartTypeBehavior.CanResampleEconSeries;

        public Task Apply()
        {
            // The usage log is written at most once per Apply, however many entries changed a
            // resample method.
            if (_entries.Where(k => k.ConversionMethodVM.ResampleMethodChanged
                                    || k.DistributionMethodVM.ResampleMethodChanged
                                    || k.NAHandlingMethodVM.ResampleMethodChanged).Count() > 0)
            {
                LogUsageUtilities.TryLogAsJsonValue(LogUsageUtilities.LogConstants.SeriesOps,
                    () => new { UpdatedSeriesIn = "chartOptions" }
                );
            }

            var tasks = new List<Task>();
            // Every entry is applied, whether or not its values changed.
            _entries.ForEach( k =>
            {
                tasks.Add( k.SeriesFrequency.Apply() );
                tasks.Add( k.ConversionMethodVM.Apply() );
                tasks.Add( k.DistributionMethodVM.Apply() );
                tasks.Add( k.NAHandlingMethodVM.Apply() );
            } );
            // The continuation ignores its argument, so the returned task finishes once every
            // update has ended, including updates that fault or are cancelled.
            return Task.Factory.ContinueWhenAll(
                tasks.ToArray(),
                _ => { });
        }
    }
}
