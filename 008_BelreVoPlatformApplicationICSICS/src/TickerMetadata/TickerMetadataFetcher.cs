namespace BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.TickerMetadata
{
    using System;
    using System.Collections.Concurrent;
    using System.Collections.Generic;
    using System.Linq;
    using RealTime;
    using Utilities;

    /// <summary>
    /// Fetcher to look up metadata about tickers.
    /// </summary>
    internal class TickerMetadataFetcher
    {
        /// <summary>
        /// FQL expression whose last result value is read as a GMT offset in milliseconds.
        /// </summary>
        internal const String TickerTimeZoneFql = "ICS_RT_TS_TIMEZONE_GMT_OFFSET();";

        /// <summary>
        /// Cache entries are never removed or refreshed. Placeholder results for tickers whose
        /// lookups failed are cached too, so those tickers are not requested again for the life of
        /// this instance.
        /// </summary>
        private readonly ConcurrentDictionary<String, TickerMetadata> _tickerMetadataCache;
        private readonly IRTDataFetcher _rtDataFetcher;
        private readonly IHistoricalFetcher _fqlDataFetcher;
        private readonly Object _getMetadataLockObject;

        public TickerMetadataFetcher(IRTDataFetcher rtDataFetcher, IHistoricalFetcher fqlDataFetcher)
        {
            if (rtDataFetcher == null)
            {
                throw new ArgumentNullException(nameof(rtDataFetcher));
            }
            if (fqlDataFetcher == null)
            {
                throw new ArgumentNullException(nameof(fqlDataFetcher));
            }

            _getMetadataLockObject = new Object();
            _rtDataFetcher = rtDataFetcher;
            _fqlDataFetcher = fqlDataFetcher;
            _tickerMetadataCache = new ConcurrentDictionary<String, TickerMetadata>();
        }

        /// <summary>
        /// Gets metadata for the specified tickers.
        /// </summary>
        /// <param name="tickers">Tickers to get metadata for.</param>
        /// <returns>Retrieved metadata. This dictionary is keyed off the ticker.</returns>
        public IDictionary<String, TickerMetadata> GetMetadata(IEnumerable<String> tickers)
        {
            // Calls are serialized so that two callers asking for the same uncached ticker do not
            // both send requests for it.
            lock (_getMetadataLockObject)
            {
                return GetMetadataImpl(tickers);
            }
        }

        /// <summary>
        /// Backing implementation of GetMetadata, which performs the necessary
        /// book keeping and cache lookups to determine what metadata needs to be retrieved
        /// and runs the necessary requests.
        /// </summary>
        /// <param name="tickers">Tickers to retrieve metadata for.</param>
        /// <returns>Retrieved metadata. This dictionary is keyed off the ticker.</returns>
        private IDictionary<String, TickerMetadata> GetMetadataImpl(IEnumerable<String> tickers)
        {
            if (tickers == null)
            {
                throw new ArgumentNullException(nameof(tickers));
            }

            var cachedResults = new Dictionary<String, TickerMetadata>();
            var requestedResults = new Dictionary<String, TickerMetadata>();
            foreach (var ticker in tickers)
            {
                TickerMetadata cachedMetadata;
                // A duplicate ticker in the input collapses to one entry, because the results are
                // keyed by ticker.
                if (_tickerMetadataCache.TryGetValue(ticker, out cachedMetadata))
                {
                    cachedResults[ticker] = cachedMetadata;
                }
                else
                {
                    requestedResults[ticker] = TickerMetadata.GenerateInvalidMetadata(ticker);
                }
            }

            // The snapshot step fills the currency and the FQL step fills the time zone. Each step
            // replaces entries through With, so the second step keeps what the first one set.
            ExecuteSnapshotRequests(requestedResults);
            ExecuteFqlRequests(requestedResults);

            foreach (var results in requestedResults)
            {
                var ticker = results.Key;
                var tickerMetadata = results.Value;
                // TryAdd keeps any existing entry. Under the lock nothing else adds, so the new
                // value goes in here.
                _tickerMetadataCache.TryAdd(ticker, tickerMetadata);
                cachedResults[ticker] = tickerMetadata;
            }

            return cachedResults;
        }

        /// <summary>
        /// Executes the snapshot requests provided, and updates the given entries with the
        /// results.
        /// </summary>
        /// <param name="requests">Requests which to run, and the pre-generated metadata objects
        /// to update with results.</param>
        private void ExecuteSnapshotRequests(IDictionary<String, TickerMetadata> requests)
        {
            if (requests == null)
            {
                throw new ArgumentNullException(nameof(requests));
            }

            var snapshotGroup = new SnapshotGroup();
            foreach (var ticker in requests.Keys)
            {
                var request = new RTRequest(ticker, new HashSet<String> { "PRICE_CURRENCY" });
                snapshotGroup.AddRequest(new RTSnapshotRequest(request));
            }

            _rtDataFetcher.RequestSnapshots(snapshotGroup);

            foreach (var snapshotRequest in snapshotGroup.GetAllRequests())
            {
                var response = snapshotGroup.GetResponseByRequestOrDefault(snapshotRequest);
                // Missing or empty values leave the placeholder currency in place.
                var currencyResult = response.GetResultOrDefault<String>("PRICE_CURRENCY").SingleOrDefault();
                var currencyIsoCode = currencyResult != null ? currencyResult.Value : NA.Val;
                // A blank value or NA.Val is treated as no data, so the placeholder currency is
                // kept.
                if (String.IsNullOrEmpty(currencyIsoCode) || (currencyIsoCode == NA.Val))
                {
                    continue;
                }

                var ticker = snapshotRequest.Request.Ticker;
                var tickerMetadata = requests[ticker];
                requests[ticker] = tickerMetadata.With(exchangeCurrencyIsoCode: currencyIsoCode);
            }
        }

        /// <summary>
        /// Executes the FQL requests provided, and updates the given entries with the
        /// results.
        /// </summary>
        /// <param name="requests">Requests which to run, and the pre-generated metadata objects
        /// to update with results.</param>
        private void ExecuteFqlRequests(IDictionary<String, TickerMetadata> requests)
        {
            if (requests == null)
            {
                throw new ArgumentNullException(nameof(requests));
            }

            // Requests built from the same ticker and expression are used later as lookup keys for
            // GetResult, so the result lookup depends on FqlRequest value equality.
            Func<string, FqlRequest> generateRequest = (ticker) => new FqlRequest(ticker, TickerTimeZoneFql);
            var fqlGroup = new FqlGroup();
            foreach (var tickerAndMetadata in requests)
            {
                var ticker = tickerAndMetadata.Key;
                fqlGroup.AddRequest(generateRequest(ticker));
            }

            _fqlDataFetcher.Execute(fqlGroup);
            foreach (var request in fqlGroup.Requests)
            {
                var ticker = request.Key.Ticker;
                var metadata = requests[ticker];
                // Only the last returned value is used. It is converted with NA-aware conversion,
                // so a missing value comes back as NA and is skipped.
                var gmtOffsetInMilliseconds = NaConvert.Convert<Int32>(fqlGroup.GetResult(generateRequest(ticker)).LastOrDefault());
                if (NA.Val == gmtOffsetInMilliseconds)
                {
                    continue;
                }

                // Worked example: an offset of -18000000 ms gives a -5 hour offset.
                var timeZone = new TimeZoneWrapper(TimeSpan.FromMilliseconds(gmtOffsetInMilliseconds));
                requests[ticker] = metadata.With(exchangeTimeZone: timeZone);
            }
        }
    }
}
