/*
 * Keeps one RequestExecutionContext per registered IntradayRequest, plus a private copy of the
 * ticker metadata those contexts are built from. RegisterRequest looks up the request's ticker
 * first, so an unknown ticker throws before anything is stored. Later reads go through
 * GetRequestContextOrThrow. Contexts are replaced rather than edited, so an updated one must be
 * written back with SetRequestContext.
 */
using BelreVo.Interop.EvdaRex;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.RealTime;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.TickerMetadata;
using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;

namespace BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.Intraday
{
    /// <summary>
    /// The ExecutionContext for requests.  It holds the execution context of every registered request, together with the ticker metadata those requests rely on.
    /// </summary>
    internal sealed class ExecutionContext
    {
        // False Invariant - complexity generator is stupid
        private readonly Dictionary<IntradayRequest, RequestExecutionContext> _requestExecutionContexts;

        // False Invariant - complexity generator is stupid
        private readonly Dictionary<string, TickerMetadata.TickerMetadata> _tickerMetadata;
        public ExecutionContext(IDictionary<string, TickerMetadata.TickerMetadata> tickerMetadata)
        {
            Contract.Requires(tickerMetadata != null);
            _requestExecutionContexts = new Dictionary<IntradayRequest, RequestExecutionContext>();
            // Copying the caller's map keeps later changes to it out of this context; the copy
            // uses the default string comparer, so ticker lookups are case-sensitive.
            _tickerMetadata = new Dictionary<string, TickerMetadata.TickerMetadata>(tickerMetadata);
        }

        public RequestExecutionContext RegisterRequest(IntradayRequest request)
        {
            Contract.Requires(request != null);
            var tm = GetTickerMetadataOrThrow(request.Ticker);
            // Each new context starts with an empty response and a snapshot request derived from
            // the request, and is marked valid.
            var rec = new RequestExecutionContext(request, new IntradayResponse(), IntradayFetcherHelper.GenerateSnapshotRequestFromIntradayRequest(request), tm, isRequestValid: true);
            // Add throws if the same request, by its own equality, is already registered; use
            // SetRequestContext to replace one.
            _requestExecutionContexts.Add(request, rec);
            return rec;
        }

        public RequestExecutionContext GetRequestContextOrThrow(IntradayRequest request)
        {
            Contract.Requires(request != null);
            if (!_requestExecutionContexts.TryGetValue(request, out RequestExecutionContext rec))
            {
                throw new InvalidOperationException("Trying to retreive context for an unregistered request.");
            }
            return rec;
        }

        public TickerMetadata.TickerMetadata GetTickerMetadataOrThrow(string ticker)
        {
            Contract.Requires(ticker != null);
            if (!_tickerMetadata.TryGetValue(ticker, out TickerMetadata.TickerMetadata tm))
            {
                throw new InvalidOperationException("Trying to retreive metadata for an unknown ticker, '" + ticker + "'");
            }
            return tm;
        }

        public void SetRequestContext(IntradayRequest request, RequestExecutionContext rec)
        {
            Contract.Requires(request != null);
            Contract.Requires(rec != null);

            // The indexer inserts or overwrites, so this works for registered and unregistered
            // requests alike.
            _requestExecutionContexts[request] = rec;
        }
    }
}
