/*
 * Resolves real-time exchange currency metadata for a batch of tickers. SubmitRequests runs three
 * steps in a fixed order. PrepareRequests builds a map from each ticker to one request per
 * requested metadata field, each starting with NA.Val as its currency. ExecuteSnapshotRequests
 * sends a single snapshot group asking for PRICE_CURRENCY on every ticker and writes each usable
 * answer back into that ticker's RtExchangeCurrencyIso entry. ProcessResults then flattens the map
 * into field-to-value results. Each field's value is read from its request's currency code, and
 * only the RtExchangeCurrencyIso entry is ever updated.
 */
#pragma warning disable 1591 // disable warning for missing XML comments.
#pragma warning disable 1572 // disable warning for @param tag without a matching parameter
#pragma warning disable 1573 // disable warning for missing @param tag

using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.FdfApiWrapper;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.RealTime;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.SnapshotService;
using BelreVo.Platform.Application.ICS.Utilities;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using BelreVo.Platform.Application.ICS.General;

namespace BelreVo.Platform.Application.ICS.Model
{
    /// <summary>
    /// Data request to retrieve the RT meta data for each ticker
    /// </summary>
    internal class RealTimeMetaDataRequest : System.IEquatable<RealTimeMetaDataRequest>
    {
        /// <summary>
        /// Both fields are read-only. A changed value is made with With as a new instance, which is
        /// how the resolver replaces map entries instead of mutating them.
        /// </summary>
        private readonly string _ticker;
        private readonly string _rtExchangeCurrencyIsoCode;

        public string Ticker { get { return _ticker; }}

        public string RtExchangeCurrencyIsoCode { get { return _rtExchangeCurrencyIsoCode; } }


        /// <summary>
        /// NA.Val marks a currency that has not been resolved. Unless a snapshot later supplies a
        /// currency, this value is what callers get back.
        /// </summary>
        public RealTimeMetaDataRequest(string ticker)
        {
            _ticker = ticker;
            _rtExchangeCurrencyIsoCode = NA.Val;
        }

        public RealTimeMetaDataRequest(string ticker, string rtExchangeCurrencyIsoCode)
        {
            _ticker = ticker;
            _rtExchangeCurrencyIsoCode = rtExchangeCurrencyIsoCode;
        }

        public override bool Equals(object obj)
        {
            if (obj == null) return false;
            if (ReferenceEquals(this, obj)) return true;
            if (obj.GetType() != GetType()) return false;
            return Equals((RealTimeMetaDataRequest)obj);
        }

        /// <summary>
        /// The ticker is compared with the static string.Equals, which tolerates null, but the
        /// currency is compared by calling Equals on this instance's code, so that code must be
        /// non-null.
        /// </summary>
        public bool Equals(RealTimeMetaDataRequest other)
        {
            if (other == null) return false;
            if (ReferenceEquals(this, other)) return true;
            return string.Equals(_ticker, other._ticker) && _rtExchangeCurrencyIsoCode.Equals(other._rtExchangeCurrencyIsoCode);
        }

        /// <summary>
        /// The unchecked block lets the multiply by 397 wrap on overflow instead of throwing. Both
        /// fields must be non-null here.
        /// </summary>
        public override int GetHashCode()
        {
            unchecked
            {
                return (_ticker.GetHashCode() * 397) ^ _rtExchangeCurrencyIsoCode.GetHashCode();
            }
        }

        /// <summary>
        /// These operators delegate to the static object.Equals, which handles null or identical
        /// operands before calling the Equals override.
        /// </summary>
        public static bool operator ==(RealTimeMetaDataRequest left, RealTimeMetaDataRequest right)
        {
            return Equals(left, right);
        }

        public static bool operator !=(RealTimeMetaDataRequest left, RealTimeMetaDataRequest right)
        {
            return !Equals(left, right);
        }

        /// <summary>
        /// A null argument means keep the current value, so With cannot set a field to null. For
        /// example, r.With(rtExchangeCurrencyIsoCode: "USD") keeps r's ticker and replaces only the
        /// currency.
        /// </summary>
        public RealTimeMetaDataRequest With(string ticker = null,
                                            string rtExchangeCurrencyIsoCode = null)
        {
            return new RealTimeMetaDataRequest(ticker ?? Ticker,
                                               rtExchangeCurrencyIsoCode ??
                                               RtExchangeCurrencyIsoCode);
        }
    }

    internal sealed class RealTimeResolutionHandler : IResolutionHandler
    {
        private IRTDataFetcher _rtDataFetcher;

        public RealTimeResolutionHandler()
        {
            _rtDataFetcher = new RTDataFetcher(new FdfClassWrapper(StartupTimer.None, ConfigFileReader.OnlineConfigDirectory), 
                                               new FdsSnapshotService(),
                                               new FidsInfoServiceWrapper(ConfigFileReader.OnlineConfigDirectory),
                                               true);
        }

        /// <summary>
        /// ExecuteSnapshotRequests mutates requestMap in place, so it must run after
        /// PrepareRequests and before ProcessResults reads the map.
        /// </summary>
        public IDictionary<string, IDictionary<IdResolutionDao.MetadataField, object>> SubmitRequests(
            IEnumerable<ResolutionRequest> requests)
        {
            Contract.Requires(requests != null);
            var requestMap = PrepareRequests(requests);
            ExecuteSnapshotRequests(requestMap);
            var resultMap = ProcessResults(requestMap);
            return resultMap;
        }

        /// <summary>
        /// Dictionary.Add throws ArgumentException when a ticker appears in two requests, or when a
        /// field repeats within one request. Empty input yields an empty map.
        /// </summary>
        private static IDictionary<string, IDictionary<IdResolutionDao.MetadataField, RealTimeMetaDataRequest>>  PrepareRequests(IEnumerable<ResolutionRequest> requests)
        {
            Dictionary<string, IDictionary<IdResolutionDao.MetadataField, RealTimeMetaDataRequest>> map = new Dictionary<string, IDictionary<IdResolutionDao.MetadataField, RealTimeMetaDataRequest>>();
            foreach (var req in requests)
            {
                var dict = new Dictionary<IdResolutionDao.MetadataField, RealTimeMetaDataRequest>();
                foreach (var metaDataField in req.MetadataFields)
                {
                    var request = new RealTimeMetaDataRequest(req.Ticker);
                    dict.Add(metaDataField, request);
                }
                map.Add(req.Ticker, dict);
            }
            return map;
        }

        /// <summary>
        /// The output keeps the input's shape: the same tickers, each with the same fields, mapped
        /// to the currency string held in each field's request.
        /// </summary>
        private static IDictionary<string, IDictionary<IdResolutionDao.MetadataField, object>> ProcessResults(
            IEnumerable<KeyValuePair<string, IDictionary<IdResolutionDao.MetadataField, RealTimeMetaDataRequest>>>
                tickerToRequestMap)
        {
            Dictionary<string, IDictionary<IdResolutionDao.MetadataField, object>> retMap = new Dictionary<string, IDictionary<IdResolutionDao.MetadataField, object>>();
            foreach (var tickerToRequests in tickerToRequestMap)
            {
                var ticker = tickerToRequests.Key;
               
                var fieldToValueMap = new Dictionary<IdResolutionDao.MetadataField, object>();

                foreach (var fieldToRequest in tickerToRequests.Value)
                {
                    var metaDataField = fieldToRequest.Key;

                    var val = fieldToRequest.Value.RtExchangeCurrencyIsoCode;

                    fieldToValueMap.Add(metaDataField, val);
                }
                retMap.Add(ticker, fieldToValueMap);
            }

            return retMap;
        }

        /// <summary>
        /// All tickers go into one group, so RequestSnapshots is called only once for the whole
        /// batch.
        /// </summary>
        private void ExecuteSnapshotRequests(IDictionary<string, IDictionary<IdResolutionDao.MetadataField, RealTimeMetaDataRequest>> requests)
        {
            Contract.Requires(requests != null);
            SnapshotGroup snapshotGroup = new SnapshotGroup();
            foreach (var ticker in requests.Keys)
            {
                snapshotGroup.AddRequest(new RTSnapshotRequest(new RTRequest(ticker, new HashSet<string> { "PRICE_CURRENCY" })));
            }
            _rtDataFetcher.RequestSnapshots(snapshotGroup);

            foreach (var result in snapshotGroup.GetAllRequests())
            {
                // SingleOrDefault yields null when there is no PRICE_CURRENCY result and throws if
                // there is more than one. A missing result falls back to NA.Val.
                var currencyResult = snapshotGroup.GetResponseByRequestOrDefault(result).GetResultOrDefault<string>("PRICE_CURRENCY").SingleOrDefault();
                string priceCurrency = currencyResult != null ? currencyResult.Value : NA.Val;
                // Empty and NA.Val currencies are skipped, so those entries keep the NA.Val they
                // were created with.
                if (!string.IsNullOrEmpty(priceCurrency) && priceCurrency != NA.Val)
                {
                    // The request is the only place where the data can be stored
                    string ticker = result.Request.Ticker;
                    // A ticker whose request did not list RtExchangeCurrencyIso among its
                    // fields is skipped.
                    RealTimeMetaDataRequest currentVal;
                    // requests[ticker] is always present because each snapshot request was built
                    // from these keys. Only the field lookup can miss.
                    if (!requests[ticker].TryGetValue(IdResolutionDao.MetadataField.RtExchangeCurrencyIso, out currentVal))
                        continue;
                    // Assigning by index replaces the existing entry with a copy that carries the
                    // resolved currency.
                    requests[ticker][IdResolutionDao.MetadataField.RtExchangeCurrencyIso] =
                        currentVal.With(rtExchangeCurrencyIsoCode: priceCurrency);
                }
            }
        }
    }

}
