using log4net;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Core.LoggerExtensions;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.Intraday;

namespace BelreVo.Platform.Application.ICS.ICS_Data_Fetcher
{
    using System;
    using System.Diagnostics.Contracts;
    using System.Collections.Generic;
    using System.Linq;


    /// <summary>
    /// A list of IntradayRequests that will be requested after fetching FqlRequest group.
    /// By wrapping an IntradayGroup together with an FqlGroup, the intraday requests will execute after the FqlRequest so that we can determine the offset of each FqlRequest's timezone.
    /// </summary>
    public class IntradayGroup : IDataRequestGroup
    {
        private readonly Dictionary<IntradayRequest, IntradayResponse> _requests;
        /// <summary>
        /// Starts as an empty dictionary in the constructor.
        /// </summary>
        internal IEnumerable<KeyValuePair<TimeSalesServiceRequest, TimeSalesServiceResponse>> ServiceRequestResponse;


        /// <summary> Requests to give to the <see cref="FetchingIntradayProxy"/> object. </summary>
        public IEnumerable<KeyValuePair<IntradayRequest, IntradayResponse>> Requests
        {
            get
            {
                return _requests;
            }
        }

        /// <summary> Indicated whether some of the data in this group could have been cached. </summary>
        public bool CanUseCache { get; set; }

        /// <summary> The status of this group. </summary>
        internal FetchingStatus FetchingStatus { get; set; }

        /// <summary> Creates an empty <see cref="IntradayGroup"/>. </summary>
        public IntradayGroup() : this(Enumerable.Empty<IntradayRequest>()) { }

        /// <summary> Creates a group from the given range of requests. </summary>
        /// <param name="requests"> Providers of requests to be assimilated into this group. </param>
        public IntradayGroup(IEnumerable<IntradayRequest> requests)
        {
            Contract.Requires(requests != null);

            ServiceRequestResponse = new Dictionary<TimeSalesServiceRequest, TimeSalesServiceResponse>();
            CanUseCache = true;
            FetchingStatus = FetchingStatus.BeforeFetch;

            _requests = new Dictionary<IntradayRequest, IntradayResponse>();
            foreach (var request in requests)
            {
                AddRequest(request);
            }
        }

        /// <summary> Adds the given <see cref="IntradayRequest"/> to this <see cref="IntradayGroup"/>. </summary>
        /// <param name="request"> Request to be added to this group. </param>
        public void AddRequest(IntradayRequest request)
        {
            Contract.Requires(request != null);
            // Requests may only be added before fetching starts.
            Contract.Assert(FetchingStatus == FetchingStatus.BeforeFetch);

            // Adding the same request twice throws, as Dictionary.Add rejects duplicate keys.
            _requests.Add(request, new IntradayResponse());
        }

        /// <summary> Gets the requested results for the given <see cref="IntradayRequest"/>. </summary>
        /// <param name="request"> The IntradayRequest whose results are being queried. </param>
        /// <returns> The requested results for the given <see cref="IntradayRequest"/>. </returns>
        /// <exception cref="KeyNotFoundException"> The provided <see cref="IntradayRequest"/> could not be found in this group. </exception>
        public IntradayResponse GetResult(IntradayRequest request)
        {
            Contract.Requires(request != null);
            // Results are only readable once the group is marked fetched.
            Contract.Assert(this.FetchingStatus == FetchingStatus.Fetched);
            Contract.Assert(_requests.ContainsKey(request));

            return this._requests[request];
        }

        /// <summary> Attempts to get the requested results for the given <see cref="IntradayRequest"/>. </summary>
        /// <param name="request"> The <see cref="IntradayRequest"/> whose results are being queried. </param>
        /// <param name="response"> The requested result for the given <see cref="IntradayRequest"/> or <c>null</c> if the result could not be found. </param>
        /// <returns> <c>true</c> if the given <see cref="IntradayRequest"/>'s results could be found; otherwise <c>false</c>. </returns>
        public bool TryGetResult(IntradayRequest request, out IntradayResponse response)
        {
            Contract.Requires(request != null);

            bool output;
            if (this._requests.ContainsKey(request))
            {
                // A present key still goes through GetResult, so before fetching the
                // fetched-status assertion fails instead of returning false.
                response = this.GetResult(request);
                output = true;
            }
            else
            {
                response = null;
                output = false;
            }
            return output;
        }

        /// <summary> Indicates whether this group has any resulting data. </summary>
        /// <returns> <c>true</c> if this group has resulting data; otherwise <c>false</c>. </returns>
        public bool HasResultData()
        {
            // True when at least one request has data for every one of its fields; a request with
            // no fields counts as having data.
            return this.Requests.Any(res => res.Key.Fields.All(key => res.Value.GetResult(key.TimeSalesField).Any()));
        }

        internal void RegisterResponseToExistingRequest(IntradayRequest request, IntradayResponse response)
        {
            Contract.Requires(request != null);
            Contract.Requires(response != null);

            if (!this._requests.ContainsKey(request))
            {
                Log.CreateExceptionAndThrow<InvalidOperationException>("Trying to register a response to an unregistered request.", msg => new InvalidOperationException(msg));
            }
            // The stored response object is updated in place rather than replaced, so references
            // held elsewhere see the data.
            _requests[request].SetResponse(response);
        }
        /// <summary>
        /// Logging infrastructure for IntradayGroup.
        /// </summary>
        private static readonly ILog Log = LogManager.GetLogger(typeof(IntradayGroup));
    }
}
