using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Core.Serialization.Json;
using Newtonsoft.Json;

namespace BelreVo.Platform.Application.ICS.ICS_Data_Fetcher
{
    /// <summary>
    /// Aggregates execute details for TimeSales Service
    /// </summary>
    [JsonObject(MemberSerialization.OptIn)]
    public class TimeSalesExecuteAggregator
    {
        /// <summary>
        /// Disposing this handle runs the action it was built with; for an aggregator made by
        /// AggregateExecute, that clears the aggregator from the DataFetcher.
        /// </summary>
        private readonly IDisposable _disposableHandle;

        /// <summary>
        /// Initializes a new instance of the <see cref="TimeSalesExecuteAggregator"/> class.
        /// </summary>
        /// <param name="disposableHandle">The disposable handle.</param>
        private TimeSalesExecuteAggregator(IDisposable disposableHandle)
        {
            // Every aggregator needs a handle, even the one the deserializer builds, which gets a
            // no-op action.
            Contract.Requires(disposableHandle != null);

            _disposableHandle = disposableHandle;
            TimeSalesLastRequest = new Dictionary<TimeSalesServiceRequest, TimeSalesServiceResponse>();
        }

        /// <summary>
        /// Gets the list of requests
        /// </summary>
        /// <value>
        /// TimeSalesLastRequests.
        /// </value>
        [JsonProperty("Requests and Responses")]
        [JsonConverter(typeof(DictionaryAsArrayConverter<TimeSalesServiceRequest, TimeSalesServiceResponse>))]
        public Dictionary<TimeSalesServiceRequest, TimeSalesServiceResponse> TimeSalesLastRequest;

        /// <summary>
        /// Adds the requests and responses.
        /// </summary>
        /// <param name="reqs">The requests.</param>
        public void AddRequestsResponses(IEnumerable<KeyValuePair<TimeSalesServiceRequest, TimeSalesServiceResponse>> reqs)
        {
            foreach (var req in reqs)
            {
                // Adding a request that is already present replaces its response, so only the last
                // response per request is kept.
                TimeSalesLastRequest[req.Key] = req.Value;
            }
        }

        /// <summary>
        /// Sets the TimeSalesExecuteAggregator in the DataFetcher instance.
        /// Returns the aggregator, which unsets the aggregator in the DataFetcher when disposed.
        /// </summary>
        /// <param name="dataFetcher">The instance of the DataFetcher class.</param>
        /// <returns>Returns the aggregator, which unsets the aggregator in the DataFetcher when disposed.</returns>
        public static TimeSalesExecuteAggregator AggregateExecute(DataFetcher dataFetcher)
        {
            // The aggregator is registered with the fetcher right away and stays registered until
            // Dispose runs the clearing action.
            var aggregator = new TimeSalesExecuteAggregator(new DisposableHandle(dataFetcher.ClearTimeSalesLastRequest));
            dataFetcher.SetTimeSalesExecuteAggregator(aggregator);
            return aggregator;
        }

        /// <summary>
        /// Private default constructor.
        /// </summary>
        [JsonConstructor]
        private TimeSalesExecuteAggregator() : this(new DisposableHandle(NoOpAction)) { }

        /// <summary>
        /// Disposes the handle held by this instance.
        /// </summary>
        public void Dispose()
        {
            _disposableHandle.Dispose();
        }

        /// <summary>
        /// This no-op must be initialized before the JSON constructor uses it, so it cannot depend
        /// on instance state.
        /// </summary>
        private static readonly Action NoOpAction = delegate { };
    }
}
