/*
 * Resolves ticker strings into TickerMetadata by sending each ticker to two resolution handlers at
 * once and merging their answers. DoFetches drops null, blank and duplicate tickers, then builds
 * one request per ticker for each handler: six FQL fields and one real-time field. Both handlers
 * run in parallel, and their per-ticker field maps are merged into one shared row per ticker.
 * ProcessResolutionResults converts those rows into TickerMetadata, dropping tickers whose
 * validity flag equals NA.Val. DoFetch is the single-ticker form of the same path.
 */
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using System.Threading.Tasks;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.FetcherCache;
using BelreVo.Platform.Application.ICS.Utilities;
using TickerMetadata = BelreVo.Platform.Application.ICS.General.FetcherCache.TickerMetadata;
using EnumExtensionMethods = BelreVo.Platform.Application.ICS.Core.EnumExtensionMethods;

namespace BelreVo.Platform.Application.ICS.Model
{
    /// <summary>
    /// Provides the FetcherCache with child objects for fetching
    /// sets of ticker metadata.<p/>
    /// This fetcher delegates the actual fetch immediately to a 
    /// hard-coded set of resolution handlers. No lazyness.<p/>
    /// This fetcher kicks off the individual resolution handlers 
    /// for parallel processing.
    /// </summary>
    public class IdResolutionDao : IFetchDao<string, TickerMetadata.TickerMetadata>
    {
        /// <summary>
        /// Flag fields compare against 1: a converted value of 1 gives true, while 0 or any other
        /// number gives false.
        /// </summary>
        private const int True = 1;
        private readonly IResolutionHandler _fqlResolutionhandler;
        private readonly IResolutionHandler _realTimeResolutionHandler;

        public IdResolutionDao()
        {
            _fqlResolutionhandler = new FqlResolutionHandler();
            _realTimeResolutionHandler = new RealTimeResolutionHandler();
        }

        /// <summary>
        /// Lets the handlers be supplied from outside; they must be different instances, since
        /// CreateResolutionRequests keys a dictionary by handler and its initializer throws on a
        /// duplicate key.
        /// </summary>
        internal IdResolutionDao(IResolutionHandler fqlHandler, IResolutionHandler realtimeHandler)
        {
            Contract.Requires(fqlHandler!=null);
            Contract.Requires(realtimeHandler!=null);

            _fqlResolutionhandler = fqlHandler;
            _realTimeResolutionHandler = realtimeHandler;
        }

        /// <summary>
        /// Resolves a single ticker into a TickerMetadata object.
        /// </summary>
        /// <param name="ticker">The ticker to fetch</param>
        public TickerMetadata.TickerMetadata DoFetch(string ticker)
        {
            Contract.Requires(ticker!=null);

            TickerMetadata.TickerMetadata tickerMetadata;

            // Returns null when the ticker is blank or was filtered out as invalid, since it then
            // has no entry in the result.
            return DoFetches(new List<string> { ticker }).TryGetValue(ticker, out tickerMetadata) ? tickerMetadata : null;
        }

        /// <summary>
        /// Resolve multiple tickers into TickerMetadata objects.  
        /// Duplicate tickers are safely ignored.  Null strings and whitespace-only strings are ignored.
        /// </summary>
        public IDictionary<string, TickerMetadata.TickerMetadata> DoFetches(IEnumerable<string> tickers)
        {
            Contract.Requires(tickers != null);
            // Distinct is case-sensitive and no trimming happens, so "ABC", "abc" and " ABC"
            // remain three tickers, while ["ABC", "ABC", " "] becomes ["ABC"].
            var trimmedDistinctTickers = tickers.ToList().Where(t => !string.IsNullOrWhiteSpace(t)).Distinct().ToList();

            return ProcessResolutionResults(ExecuteResolutions(CreateResolutionRequests(trimmedDistinctTickers)));
        }

        /// <summary>
        /// The HashSets compare requests by reference, so de-duplication relies on DoFetches
        /// already making tickers distinct.
        /// </summary>
        private IEnumerable<KeyValuePair<IResolutionHandler, IEnumerable<ResolutionRequest>>> CreateResolutionRequests(
            IEnumerable<string> tickers)
        {
            var fqlResolutionRequests = new HashSet<ResolutionRequest>();
            var rtResolutionRequests = new HashSet<ResolutionRequest>();

            foreach (var ticker in tickers)
            {
                var fqlRqst = new ResolutionRequest(ticker, 
                    new List<MetadataField>
                    {
                        MetadataField.CurrencyISO,
                        MetadataField.CaresAboutPence,
                        MetadataField.ValidTicker,
                        MetadataField.Cusip,
                        MetadataField.CompanyName,
                        MetadataField.SupportRtFxConversion
                    });

                var rtRqst = new ResolutionRequest(ticker,
                    new List<MetadataField>
                    {
                        MetadataField.RtExchangeCurrencyIso
                    });

                fqlResolutionRequests.Add(fqlRqst);
                rtResolutionRequests.Add(rtRqst);
            }

            // Each handler receives only the fields it resolves; RtExchangeCurrencyIso goes to the
            // real-time handler because it has no FqlExpression attribute for the FQL handler to
            // read.
            return new Dictionary<IResolutionHandler, IEnumerable<ResolutionRequest>>
                                                     {
                                                         { _fqlResolutionhandler, fqlResolutionRequests },
                                                         { _realTimeResolutionHandler, rtResolutionRequests }
                                                     };
        }

        private static IEnumerable<KeyValuePair<string, IDictionary<MetadataField, object>>> ExecuteResolutions(
            IEnumerable<KeyValuePair<IResolutionHandler, IEnumerable<ResolutionRequest>>> requests)
        {
            var coalescedResultMap = new ConcurrentDictionary<string, IDictionary<MetadataField, object>>();

            // The two handlers run concurrently; an exception in either surfaces as an
            // AggregateException from Parallel.ForEach.
            Parallel.ForEach(requests, currentRequest =>
            {
                var resolutionHandler = currentRequest.Key;
                var requestCollection = currentRequest.Value;

                foreach (var tickerToResultMap in resolutionHandler.SubmitRequests(requestCollection))
                {
                    var ticker = tickerToResultMap.Key;
                    // Find out if the ConcurrentDictionary already has a entry that we can safely add to,
                    // if not add a new one.
                    coalescedResultMap.TryAdd(ticker, new ConcurrentDictionary<MetadataField, object>());
                    // Whichever handler arrives first creates the row; the other gets the same
                    // ConcurrentDictionary from the indexer, so both add to one row. Their field
                    // sets do not overlap, so Add does not meet a duplicate key.
                    var rowMap = coalescedResultMap[ticker];
                    foreach (var columns in tickerToResultMap.Value)
                    {
                        rowMap.Add(columns);
                    }
                }
            });
   
            return coalescedResultMap;
        }

        private static IDictionary<string, TickerMetadata.TickerMetadata> ProcessResolutionResults(
            IEnumerable<KeyValuePair<string, IDictionary<MetadataField, object>>> coalescedResultMap)
        {
            var returnMap = new Dictionary<string, TickerMetadata.TickerMetadata>();

            foreach (var tuple in coalescedResultMap)
            {
                var resultRow = tuple.Value;
                var ticker = tuple.Key;
                // Every row must hold all seven fields: the indexer throws if either handler left
                // a ticker out of its result.
                var companyName = resultRow[MetadataField.CompanyName].Convert<string>();
                var caresAbtPence = resultRow[MetadataField.CaresAboutPence].Convert<int>() == True;
                var currencyIso = resultRow[MetadataField.CurrencyISO].Convert<string>();
                var validTicker = resultRow[MetadataField.ValidTicker].Convert<int>() == True;
                var cusip = resultRow[MetadataField.Cusip].Convert<string>();
                var fxConversion = resultRow[MetadataField.SupportRtFxConversion].Convert<string>();
                var rtExchCurrency = resultRow[MetadataField.RtExchangeCurrencyIso].Convert<string>();

                // A description that matches no FxConversionType member keeps
                // DoesNotSupportConversion.
                var fxConversionType = TickerMetadata.FxConversionType.DoesNotSupportConversion;
                System.Enum fxValue;
                if(EnumExtensionMethods.TryGetEnumFromDescription(typeof(TickerMetadata.FxConversionType),
                  fxConversion, out fxValue))
                {
                    fxConversionType = (TickerMetadata.FxConversionType)fxValue;
                }

                // Remove the Company name when the ticker is invalid, 
                // represent "allocation" behavior in the legacy code base.
                if (!validTicker && ticker == companyName)
                {
                    companyName = NA.Val;
                }

                // Filter out invalid tickers from the result map
                if (resultRow[MetadataField.ValidTicker].Convert<int>() != NA.Val)
                {
                    // Add cannot meet a duplicate ticker because the merged map has one key per
                    // ticker.
                    returnMap.Add(ticker, new TickerMetadata.TickerMetadata(ticker, companyName, caresAbtPence, currencyIso, cusip, fxConversionType, rtExchCurrency));
                }
            }

            return returnMap;
        }

        /// <summary>
        /// Each FqlExpression holds the FQL code GetFqlRequest sends for that field; CompanyName,
        /// CurrencyISO, CaresAboutPence, ValidTicker, Cusip and SupportRtFxConversion carry one,
        /// while RtExchangeCurrencyIso does not.
        /// </summary>
        internal enum MetadataField
        {
            [FqlExpression("FWC_SEC_NAME()@'';")]
            CompanyName,
            [FqlExpression("ICS_CURRENCY_ISO();")]
            CurrencyISO,
            [FqlExpression("ICS_CARES_ABOUT_PENCE();")]
            CaresAboutPence,
            [FqlExpression("ICS_IS_VALID_TICKER();")]
            ValidTicker,
            [FqlExpression("ICS_RESOLVE_ID();")]
            Cusip,
            [FqlExpression("ICS_GET_FX_CONVERSION_SUPPORT();")]
            SupportRtFxConversion,
            RtExchangeCurrencyIso
        }
    }
}
