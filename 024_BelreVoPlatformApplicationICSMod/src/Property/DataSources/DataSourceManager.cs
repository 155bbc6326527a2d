/*
 * Chooses a ticker according to the definition's Id type. On each RequestUpdate it builds a fresh
 * PerModeDataSourceManager from either the intraday or the end-of-day definition, and forwards
 * that manager's value updates. Both SetTickers and RequestUpdate dispose the current per-mode
 * manager, so at most one is held at a time. For Id types that need a ticker, SetTickers must run
 * first; otherwise the ticker is null and subscribers are sent NA. ProcessUpdate sends NA whenever
 * no per-mode manager exists.
 */
using System;
using System.Diagnostics.Contracts;
using BelreVo.Platform.Application.ICS.Application.Services;
using BelreVo.Platform.Application.ICS.General.FetcherCache.TickerMetadata;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data.DataSource;
using BelreVo.Platform.Application.ICS.Model.Perquency;
using BelreVo.Platform.Application.ICS.Model.Property.Definition;
using BelreVo.Platform.Application.ICS.Model.Services;
using BelreVo.Platform.Application.ICS.Utilities;

namespace BelreVo.Platform.Application.ICS.Model.Property.DataSources
{
    public class DataSourceManager : ICanUpdateSource, IDisposable
    {
        private readonly FdsChartDataSourceDefinition _definition;
        /// <summary>
        /// Null until SetTickers runs; empty for the None and NotAFormula Id types.
        /// </summary>
        private string _ticker;

        private PerModeDataSourceManager _perModeDataSource;
        private readonly IServiceProvider _services;
        private bool _disposed;

        public string Ticker
        {
            get { return _ticker; }
        }

        /// <summary>
        /// Example: with Id RelativeId and relativeTicker "X", _ticker becomes "X". The manager
        /// built for the previous ticker is then disposed.
        /// </summary>
        public void SetTickers(string primaryTicker, string relativeTicker, string seriesTicker)
        {
            switch (_definition.Id)
            {
                case FdsChartPropertyIdType.None:
                case FdsChartPropertyIdType.NotAFormula:
                    _ticker = string.Empty;
                    break;
                case FdsChartPropertyIdType.PrimaryId:
                    _ticker = primaryTicker;
                    break;
                case FdsChartPropertyIdType.RelativeId:
                    _ticker = relativeTicker;
                    break;
                case FdsChartPropertyIdType.SeriesId:
                    _ticker = seriesTicker;
                    break;
                case FdsChartPropertyIdType.CustomId:
                    _ticker = _definition.CustomId;
                    break;
                // Throws for any Id value not listed above, before the ticker or the manager is
                // touched.
                default:
                    throw new NotImplementedException("Unknown id type");
            }

            // The next RequestUpdate builds its manager against the ticker that was just chosen.
            ReleasePreviouslyUsedResources();
        }

        public DataSourceManager(FdsChartDataSourceDefinition definition, IServiceProvider services)
        {
            Contract.Requires(definition != null);
            Contract.Requires(services != null);

            _definition = definition;
            _services = services;
        }

        public void RequestUpdate(DataSourceParameter dsp, DataRequestGroup group)
        {
            Contract.Requires(dsp != null);
            Contract.Requires(group != null);

            // This releases the previous manager, so a manager from an earlier request is never
            // processed with this group.
            ReleasePreviouslyUsedResources();

            // None and NotAFormula count as supported even with an empty ticker; every other Id
            // needs a non-empty one. Example: PrimaryId with an empty primary ticker gives false.
            // NA is raised, no manager is built, and ProcessUpdate later raises NA again.
            var supportedType = _definition.Id == FdsChartPropertyIdType.None
                             || _definition.Id == FdsChartPropertyIdType.NotAFormula
                             || !string.IsNullOrEmpty(_ticker);

            // Subscribers are told the value is NA right away, but execution carries on. Neither
            // branch below builds a source without a usable ticker.
            if (!supportedType)
                RaiseValueUpdated(this, new ValueUpdatedEventArg(new[] { ResultData.NaData }));

            // Intraday frequency uses IntradayDefinition, and any other frequency type uses
            // EndOfDayDefinition. A missing definition leaves no manager, which ProcessUpdate
            // reports as NA.
            if (dsp.Frequency.Type == General.FrequencyType.Intraday)
            {
                if (_definition.IntradayDefinition != null && supportedType)
                    _perModeDataSource = new PerModeDataSourceManager(_definition.IntradayDefinition, _services, _ticker);
            }
            else if (_definition.EndOfDayDefinition != null && supportedType)
                _perModeDataSource = new PerModeDataSourceManager(_definition.EndOfDayDefinition, _services, _ticker);

            if (_perModeDataSource != null)
            {
                // The handler is attached before RequestUpdate so that no update raised during the
                // request is missed.
                _perModeDataSource.ValueUpdated += OnSubSourcesValueUpdated;
                _perModeDataSource.RequestUpdate(dsp, group);
            }
        }

        public void ProcessUpdate(DataRequestGroup group)
        {
            Contract.Requires(group != null);

            // Without a manager, NA is raised, so subscribers always receive something for a
            // processed group.
            if (_perModeDataSource != null)
                _perModeDataSource.ProcessUpdate(group);
            else
                RaiseValueUpdated(this, new ValueUpdatedEventArg(new[] { ResultData.NaData }));
        }

        public void CancelRealTimeSubscription()
        {
            if (_perModeDataSource != null)
                _perModeDataSource.CancelRealTimeSubscription();
        }

        public event EventHandler<ValueUpdatedEventArg> ValueUpdated;

        /// <summary>
        /// Afterwards _perModeDataSource is null until the next RequestUpdate builds one.
        /// </summary>
        private void ReleasePreviouslyUsedResources()
        {
            if (_perModeDataSource != null)
                _perModeDataSource.Dispose();

            _perModeDataSource = null;
        }

        private void RaiseValueUpdated(object sender, ValueUpdatedEventArg args)
        {
            EventHandler<ValueUpdatedEventArg> handler = ValueUpdated;
            if (handler != null)
                handler(sender, args);
        }

        /// <summary>
        /// The original sender is passed through, so subscribers see the inner sub-source as
        /// sender, not this manager.
        /// </summary>
        private void OnSubSourcesValueUpdated(object sender, ValueUpdatedEventArg args)
        {
            RaiseValueUpdated(sender, args);
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Runs once; only a per-mode manager that still exists is unsubscribed and disposed.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (_disposed) return;

            if (disposing && _perModeDataSource != null)
            {
                _perModeDataSource.ValueUpdated -= OnSubSourcesValueUpdated;
                _perModeDataSource.Dispose();
            }

            _disposed = true;
        }
    }
}
