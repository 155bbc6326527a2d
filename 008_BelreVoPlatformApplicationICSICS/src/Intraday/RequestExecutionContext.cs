/*
 * Holds one request's state: the request, its response, the derived snapshot request, its ticker
 * metadata and a validity flag. Instances never change after construction; With builds a modified
 * copy, so callers must keep the returned object.
 */
using System.Diagnostics.Contracts;
using BelreVo.Interop.EvdaRex;
using BelreVo.Platform.Application.ICS.Core;

namespace BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.Intraday
{
    internal sealed class RequestExecutionContext
    {
        private readonly IntradayRequest _request;
        public IntradayRequest Request => _request;

        private readonly IntradayResponse _response;
        public IntradayResponse Response => _response;

        private readonly RTSnapshotRequest _snapshotRequest;
        public RTSnapshotRequest SnapshotRequest => _snapshotRequest;


        private readonly bool _isRequestValid;
        public bool IsRequestValid => _isRequestValid;


        private readonly TickerMetadata.TickerMetadata _tickerMetadata;
        public TickerMetadata.TickerMetadata TickerMetadata => _tickerMetadata;

        public RequestExecutionContext(IntradayRequest request, IntradayResponse response, RTSnapshotRequest ssRequest, TickerMetadata.TickerMetadata tickerMetadata, bool isRequestValid)
        {
            Contract.Requires(request != null);
            Contract.Requires(response != null);
            // The snapshot request is the only reference argument not required to be non-null.
            Contract.Requires(tickerMetadata != null);

            _request = request;
            _response = response;
            _tickerMetadata = tickerMetadata;
            _isRequestValid = isRequestValid;

            _snapshotRequest = ssRequest;
        }

        /// <summary>
        /// Each null argument keeps the current value, so a reference field cannot be cleared
        /// through With; isRequestValid is nullable so false can still be set. Example:
        /// ctx.With(isRequestValid: false) keeps request, response, snapshot request and metadata
        /// and only flips validity.
        /// </summary>
        public RequestExecutionContext With(IntradayRequest request = null, IntradayResponse response = null, RTSnapshotRequest ssRequest = null, TickerMetadata.TickerMetadata tickerMetadata = null, bool? isRequestValid = null)
        {
            var actualRequest = request ?? _request;
            var actualResponse = response ?? _response;
            var actualSnapshotRequest = ssRequest ?? _snapshotRequest;
            var actualTickerMetadata = tickerMetadata ?? _tickerMetadata;

            return new RequestExecutionContext(actualRequest, actualResponse, actualSnapshotRequest, actualTickerMetadata, isRequestValid ?? _isRequestValid);
        }
    }
}
