using log4net;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Core.LoggerExtensions;
using BelreVo.Platform.Application.ICS.Core.Serialization.Json;
using BelreVo.Platform.Application.ICS.Extensions.DateTimeExtensions;
using BelreVo.Platform.Application.ICS.Utilities;

namespace BelreVo.Platform.Application.ICS.ICS_Data_Fetcher
{
    using System;
    using System.Collections.Generic;
    using System.Diagnostics.Contracts;
    using System.Linq;
    using Newtonsoft.Json;

    /// <summary>
    /// A group of FQL requests that will fetch the associated data for a certain collection of FqlRequests.
    /// Can be used as a wrapper around the GetResult(FqlRequest request) method that an FqlGroup has after an Execute command is run.
    /// </summary>
    [JsonObject(MemberSerialization.OptIn)]
    public class FqlGroup : IDataRequestGroup
    {
        /// <summary>
        /// Main data structure of the FqlGroup, the keys are FqlRequest objects and the returned FQL data is mapped to the Response variable of the FqlResponse values.
        /// </summary>
        [JsonConverter(typeof(DictionaryAsArrayConverter<FqlRequest, FqlResponse>))]
        [JsonProperty("ResponsesByRequest")]
        private readonly IDictionary<FqlRequest, FqlResponse> _requests;  //FqlRequest = Key, FqlResponse  = Value.

        /// <summary>
        /// Flag to use cached data. This will allow the FqlFetcher to use cached data (performance increase) if applicable.
        /// </summary>
        public bool CanUseCache { get; set; }

        /// <summary>
        /// Flag to use the current ticker's local date policy.
        /// </summary>
        [JsonProperty("SetDatePolicyToLocal")]
        private bool _useTickersLocalDatePolicy;
        public bool UseTickersLocalDatePolicy
        {
            get
            {
                return _useTickersLocalDatePolicy;
            }
            set
            {
                _useTickersLocalDatePolicy = value;
            }
        }

        /// <summary>
        /// Publicly facing container for FQLGroup data.
        /// </summary>
        public IDictionary<FqlRequest, FqlResponse> Requests { get { return _requests; } }
        
        /// <summary>
        /// Returns the result of the given <see cref="FqlRequest"/>. Should only be called after FqlGroup.Execute().
        /// </summary>
        /// <param name="request"><see cref="FqlRequest"/> to get the result of.</param>
        /// <returns>Results given by FQL API.</returns>
        public IList<object> GetResult(FqlRequest request)
        {

            IList<object> results = null;
            if (!TryGetResult(request, out results))
            {
                // Raised when the request was never added to this group; TryGetResult returns
                // false in that case.
                Log.CreateExceptionAndThrow<InvalidOperationException>("Attempted to get a FQL result for an item that was not queried. " + Environment.NewLine + request, s => new InvalidOperationException(s));
            }

            return results;
        }

        /// <summary>
        /// Attempts to get the results of the the given <see cref="FqlRequest"/>. Should only be called after FqlGroup.Execute().
        /// </summary>
        /// <param name="request"><see cref="FqlRequest"/> to get the result of.</param>
        /// <param name="results">Results given by FQL API.</param>
        /// <returns>Whether the requested results can be obtained.</returns>
        public bool TryGetResult(FqlRequest request, out IList<object> results)
        {
            FqlResponse fqlResponse;
            if (_requests.TryGetValue(request, out fqlResponse))
            {
                if (fqlResponse.Response == null)
                {
                    // A request added through AddRequest has a null Response until a fetch fills
                    // it, so this separates "not yet executed" from "not queried".
                    Log.CreateExceptionAndThrow<InvalidOperationException>("Attempted to get a FQL result before executing the FQL. " + Environment.NewLine + request, s => new InvalidOperationException(s));   
                }
                // Time requests get each value parsed and converted to UTC from the request's
                // source zone; all other responses are returned as a copy.
                var timeRequest = request as FqlTimeRequest;
                if (timeRequest != null)
                {
                    var timeResults = new List<object>();
                    foreach (var resultObj in fqlResponse.Response)
                    {
                        DateTime resultTime;
                        // Values that do not parse as a date become NA, which is still passed
                        // through the NA-aware UTC conversion.
                        if (!DateTime.TryParse(NaConvert.Convert<string>(resultObj), out resultTime))
                        {
                            resultTime = (DateTime)NA.Val;
                        }

                        resultTime = resultTime.NaAwareConvertTimeToUtc(timeRequest.SourceTimeZone);
                        timeResults.Add(resultTime);
                    }

                    results = timeResults;
                    return true;
                }
                
                // A new list is returned so callers cannot change the stored response.
                results = new List<object>(fqlResponse.Response);
                return true;
            }

            // On failure results is an empty list, never null.
            results = Enumerable.Empty<object>().ToList();
            return false;
        }

        /// <summary>
        /// Constructor of the <see cref="FqlGroup"/>, no FqlResponses (Requests) are set during construction of the FqlGroup.
        /// </summary>
        public FqlGroup()
        {
            // Defaults: cache allowed, no local date policy.
            _requests = new Dictionary<FqlRequest, FqlResponse>();
            CanUseCache = true;
            UseTickersLocalDatePolicy = false;
        }

        /// <summary>
        /// Constructor of the <see cref="FqlGroup"/>. FqlGroup instances are initialized with the given requests and their responses.
        /// </summary>
        /// <param name="requests">Collection of request to create the FqlGroup from</param>
        public FqlGroup(IDictionary<FqlRequest, FqlResponse> requests) : this()
        {
            // The given dictionary replaces the one from this(), and is used by reference, not
            // copied; the defaults still apply.
            _requests = requests;
        }

        /// <summary>
        /// Adds a <see cref="FqlRequest"/> to this FqlGroup.
        /// </summary>
        /// <param name="request">The <see cref="FqlRequest"/> to add.</param>
        public void AddRequest(FqlRequest request)
        {
            // Adding an existing request replaces its response with an empty one, discarding any
            // earlier result.
            _requests[request] = new FqlResponse();
        }

        /// <summary>
        /// Logging infrastructure for FqlGroup.
        /// </summary>
        private static readonly ILog Log = LogManager.GetLogger(typeof(FqlGroup));
    }
}
