/*
 * Builds one IntradayRequest per RequestUpdate and adds it to the caller's DataRequestGroup.
 * Real-time results arrive through the request's callback and are raised on ValueUpdated, using
 * the real-time field. Time-and-sales results are collected from the group in ProcessUpdate and
 * raised on InitialValueUpdated and then on ValueUpdated. The request asks for an exact period
 * when the frequency is Intraday and a time-sales definition exists. Otherwise it asks for a
 * one-minute Now-to-Now window, and only when the ticker supports real-time FX conversion in
 * end-of-day mode. The latest request is kept for processing, cancelling and disposal.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using BelreVo.Platform.Application.ICS.Application.Services;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data.DataSource;
using BelreVo.Platform.Application.ICS.Model.Perquency;
using BelreVo.Platform.Application.ICS.Model.Property.Definition;
using BelreVo.Platform.Application.ICS.Model.Services;
using FetcherCache = BelreVo.Platform.Application.ICS.General.FetcherCache;

namespace BelreVo.Platform.Application.ICS.Model.Property.DataSources
{
    public class IntradayDataSource : ICanUpdateSource
    {
        private readonly IntradayDefinition _intradayDefinition;
        private readonly string _ticker;
        /// <summary>
        /// Holds the last request that was added to a group. It stays unchanged when a
        /// RequestUpdate produces no request.
        /// </summary>
        private IntradayRequest _request;
        private readonly FetcherCache.TickerMetadata.TickerMetadataCache _tickerCache;
        private readonly IFrequencyService _frequencyService;
        private readonly IDateResolutionService _dateService;
        /// <summary>
        /// The host settings time zone is used to turn the requested dates into an intraday period.
        /// </summary>
        private readonly TimeZoneInfo _timezone;
        private bool _disposed;

        public IntradayDataSource(IntradayDefinition intradayDefinition, IServiceProvider services, string ticker)
        {
            Contract.Requires(intradayDefinition != null);
            Contract.Requires(ticker != null);
            Contract.Requires(services != null);
            _intradayDefinition = intradayDefinition;
            _tickerCache = services.GetServiceOrThrow<FetcherCache.TickerMetadata.TickerMetadataCache>();
            _frequencyService = services.GetServiceOrThrow<IFrequencyService>();
            _dateService = services.GetServiceOrThrow<IDateResolutionService>();
            _ticker = ticker;
            _timezone = services.GetServiceOrThrow<IHostSettingsService>().TimeZone;
        }

        public void RequestUpdate(DataSourceParameter dsp, DataRequestGroup group)
        {
            Contract.Requires(dsp != null);
            Contract.Requires(group != null);
            IntradayRequest request = GenerateIntradayRequest(dsp, rt =>
            {
                // Error results and empty results are dropped without raising an event.
                if (rt.Error || !rt.Any())
                    return;
                IEnumerable<ResultData> data = rt.GetResultsOf(_intradayDefinition.RealTimeDefinition.FieldName);
                RaiseValueUpdated(this, new ValueUpdatedEventArg(data));
            });

            // Null in end-of-day mode when the ticker lacks FX support; nothing is then added to
            // the group.
            if (request != null)
            {
                group.AddRequest(request);
                _request = request;
            }
        }

        public void ProcessUpdate(DataRequestGroup group)
        {
            Contract.Requires(group != null);
            IntradayResponse response;
            // Values are raised only when a request exists, a time-sales definition exists and the
            // group holds a result for that request. Without a time-sales definition, updates come
            // only from the real-time callback.
            if (_request != null && _intradayDefinition.TimeSalesDefinition != null && group.TryGetResult(_request, out response))
            {
                // The same event args go to both events. InitialValueUpdated fires first, so a
                // listener using it for base values, such as CalculationDataSource, has them
                // before the same data reaches its ValueUpdated handler.
                var metaData = new ValueUpdatedEventArg(response.GetResult(_intradayDefinition.TimeSalesDefinition.FieldName));
                RaiseInitialValueUpdated(this, metaData);
                RaiseValueUpdated(this, metaData);
            }
        }

        public void CancelRealTimeSubscription()
        {
            if (_request != null)
                _request.CancelRequest();
        }

        public event EventHandler<ValueUpdatedEventArg> ValueUpdated;
        public event EventHandler<ValueUpdatedEventArg> InitialValueUpdated;

        private IntradayRequest GenerateIntradayRequest(DataSourceParameter dsp, Action<RTResult> callBack)
        {
            // Example: Historical frequency gives false even when a time-sales definition exists.
            // Only Intraday frequency with time-sales data asks for an exact period.
            bool needExactFrequency = (dsp.Frequency.Type == General.FrequencyType.Intraday)
                                          ? _intradayDefinition.TimeSalesDefinition != null
                                          : false;
            // Which source type answers the FX-conversion check depends on whether the frequency
            // is Intraday.
            bool tickerDoesSupportsFxConversions = (dsp.Frequency.Type == General.FrequencyType.Intraday)
                                                       ? ChartBasicObjects.Data.DataSource.IntradayDataSource.SupportsRtFxConversion(_tickerCache, _ticker)
                                                       : RealTimeDataSource.SupportsRtFxConversion(_tickerCache, _ticker);
            var localCurrency = CurrencyResolver.ResolveLocalCurrency(_tickerCache, _ticker, dsp.Currency);
            // The request carries a single field description built from the definition.
            var fields = new HashSet<IntradayFieldInfo> { GenerateIntradayFieldInfo() };

            if (needExactFrequency)
            {
                // IntradayPeriod resolves the requested dates and frequency into concrete start
                // and end times and an intraday frequency.
                var period = new IntradayPeriod(dsp.StartDate, dsp.EndDate, dsp.Frequency, _frequencyService, _dateService, _timezone);
                return new IntradayRequest(_ticker, localCurrency, fields, period.StartDateTime, period.EndDateTime, period.Frequency, dsp.FillEmptyBins, callBack, tickerDoesSupportsFxConversions);
            }

            // Reached for non-Intraday frequency, or for Intraday without time-sales data. No FX
            // support for end-of-day mode means no request.
            if (!DataSourceHelper.TickerDoesSupportsRtFxConversionsForEndOfDayMode(_ticker, dsp.Currency, _tickerCache))
                return null;

            // A Now-to-Now window with one-minute bins, used for the real-time callback only.
            return new IntradayRequest(_ticker, localCurrency, fields, IntradayDateTime.Now, IntradayDateTime.Now, new IntradayFrequency(IntradayFrequencyUnit.Minute, 1), dsp.FillEmptyBins, callBack, tickerDoesSupportsFxConversions);
        }

        /// <summary>
        /// Example: with no time-sales definition, the primary and backup field names are both the
        /// real-time field name.
        /// </summary>
        private IntradayFieldInfo GenerateIntradayFieldInfo()
        {
            var backupFieldName = _intradayDefinition.TimeSalesDefinition == null
                                      ? _intradayDefinition.RealTimeDefinition.FieldName
                                      : _intradayDefinition.TimeSalesDefinition.FieldName;

            return new IntradayFieldInfo(_intradayDefinition.RealTimeDefinition.FieldName, backupFieldName, _intradayDefinition.RealTimeDefinition.BinStrategy);
        }

        private void RaiseValueUpdated(object sender, ValueUpdatedEventArg args)
        {
            EventHandler<ValueUpdatedEventArg> handler = ValueUpdated;
            if (handler != null)
                handler(sender, args);
        }

        private void RaiseInitialValueUpdated(object sender, ValueUpdatedEventArg args)
        {
            EventHandler<ValueUpdatedEventArg> handler = InitialValueUpdated;
            if (handler != null)
                handler(sender, args);
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Runs once; disposes only the last stored request.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (_disposed) return;

            if (disposing)
            {
                if (_request != null)
                    _request.Dispose();
            }

            _disposed = true;
        }
    }
}
