/*
 * Gets each ticker's first and last trading-record dates. It builds one ICS_TRADING_RECORD() FQL
 * request per ticker, puts them all in a single group, runs the group once, and then reads two
 * result values back for every request.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using BelreVo.Platform.Application.ICS.General.FetcherCache;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;
using BelreVo.Platform.Application.ICS.Utilities;

namespace BelreVo.Platform.Application.ICS.General.TradingRecord
{
    public class TradingRecordFetchDao : IFetchDao<string, TradingRecord>
    {
        private readonly FqlFetcher _fqlfetcher = new FqlFetcher();

        private static FqlRequest GetFirstTradeRecordRequest(string request)
        {
            return new FqlRequest(request, "ICS_TRADING_RECORD()");
        }

        public TradingRecord DoFetch(string request)
        {
            if(request == null)
                throw new ArgumentNullException();

            TradingRecord result;
            // Fetches as a batch of one. For an empty-string ticker no request is made, so
            // TryGetValue leaves result as null.
            DoFetches(new List<string> {request}).TryGetValue(request, out result);
            return result;
        }

        public IDictionary<string, TradingRecord> DoFetches(IEnumerable<string> tickers)
        {
            var tickerList = tickers.ToList();
            var fqlGroup = new FqlGroup();
            var requestMap = new Dictionary<string, FqlRequest>();
            // Empty tickers are skipped. If a ticker repeats, only its last request is kept in the
            // map, so the result has a single entry for it.
            foreach (var ticker in tickerList.Where(r => !r.Equals(string.Empty)))
            {
                var tradingRequest = GetFirstTradeRecordRequest (ticker);
                requestMap [ticker] = tradingRequest;
                fqlGroup.AddRequest (tradingRequest);
            }

            this._fqlfetcher.Execute(fqlGroup);
            var tradingRecords = new Dictionary<string, TradingRecord>();
            foreach ( var mapping in requestMap )
            {
                // Result index 0 is read as the first date and index 1 as the last date, each
                // converted to a string by NaConvert.
                var firstDate = NaConvert.Convert<string>(fqlGroup.GetResult(mapping.Value)[0]);
                var lastDate = NaConvert.Convert<string>(fqlGroup.GetResult(mapping.Value)[1]);

                tradingRecords.Add(mapping.Key, new TradingRecord(mapping.Key, firstDate, lastDate));
            }

            return tradingRecords;
        }
    }
}
