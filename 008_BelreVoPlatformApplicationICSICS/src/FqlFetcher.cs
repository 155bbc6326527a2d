using System.IO;
using System.Threading;
using log4net;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Core.Logging;
using BelreVo.Platform.Application.ICS.Core.Services;
using BelreVo.Platform.Application.ICS.Utilities;

namespace BelreVo.Platform.Application.ICS.ICS_Data_Fetcher
{
    using System;
    using System.Collections.Generic;
    using System.Diagnostics.Contracts;
    using System.Linq;
    using System.Threading.Tasks;
    using Newtonsoft.Json;

    /// <summary>
    /// Fetches FQL requests using the FQLAPI.
    /// Note that FQL API calls needs to be done as follows in the case of "Parameterized requests". General FQL requests (ie no parameterization) can be done from any number of threads simultaneously as these http calls. But with Parameterized queries, 
    /// Horrible things happen if we call it from more than one thread at a time.
    /// The way Dataservices/FQL has implemented parameterization in PA is they've taken all the parameters that a client can send (Request.Params.SetParam() 
    ///	they have placed them all in one static class: PAS_Global. 
    ///	We can only make one client call at a time and only return to the main thread after that client call is complete. MULTI-THREADING is Nightmare !.
    /// The resulting data needs to be synchronously extracted into each FqlResponse after each call.
    /// </summary>
    public class FqlFetcher : IHistoricalFetcher
    {
        /// <summary> IHistoricalFetcher interface function for executing the given <see cref="FqlGroup"/>. This executes the FqlGroup as efficiently as possible. </summary>
        /// <param name="fqlRequests"> FqlGroup to execute. </param>
        /// <param name="cancelToken"> Token used to stop execution. Non-finished tasks are set to NA values.</param>
        public void Execute(FqlGroup fqlRequests, CancellationToken cancelToken = new CancellationToken())
        {
            // An empty group returns before any task or setup request is built, so responses stay
            // untouched.
            if (fqlRequests.Requests.Count == 0)
            {
                return;
            }

            // These setup requests go to every task ahead of its own requests, so each task sets
            // the calendar and reloads the database ordering first.
            var initialFqlRequests = new List<FqlRequest>
            {
                new FqlRequest(string.Empty, FqlFormulas.SetCalendar(_calendar)),
                new FqlRequest(string.Empty, FqlFormulas.PickUpDatabaseOrderChanges)
            };

            // The local date policy is only added when the group asks for it; otherwise the
            // default policy stays in force.
            if (fqlRequests.UseTickersLocalDatePolicy)
            {
                initialFqlRequests.Add(new FqlRequest(string.Empty, SetDatePolicyToTickerLocalFql));
            }

            // If all requests are for a single ticker we split the requests individually over the tasks to allow us to do simultaneous requests.
            // Otherwise we split by tickers, keeping all requests of a ticker in the same task.
            // This is most effective when we have a small number of tickers and a large number of dates per ticker.
            const int taskCount = 2;
            // Two buckets are filled round-robin; an empty bucket is skipped later, so one ticker
            // with one request starts a single task.
            var requestsByTask = new List<FqlRequest>[taskCount];
            for (int i = 0; i < taskCount; ++i)
            {
                requestsByTask[i] = new List<FqlRequest>();
            }

            // Tickers are grouped case-insensitively, so "abc" and "ABC" share a bucket even
            // though FqlRequest equality is case-sensitive.
            var requestsByTicker = new Dictionary<string, List<FqlRequest>>(StringComparer.OrdinalIgnoreCase);
            foreach (var request in fqlRequests.Requests.Keys)
            {
                if (!requestsByTicker.ContainsKey(request.Ticker))
                {
                    requestsByTicker.Add(request.Ticker, new List<FqlRequest>());
                }

                requestsByTicker[request.Ticker].Add(request);
            }

            var requestPassCount = 0;
            if (requestsByTicker.Count == 1)
            {
                // With a single ticker, spread the individual requests over all tasks.
                foreach (var request in fqlRequests.Requests.Keys)
                {
                    // Round-robin by request: with five requests, tasks get 3 and 2.
                    requestsByTask[requestPassCount % requestsByTask.Length].Add(request);
                    ++requestPassCount;
                }
            }
            else
            {
                // With several tickers, the requests of each ticker stay together.
                // The tickers are spread over all tasks.
                foreach (var request in requestsByTicker)
                {
                    // Round-robin by ticker: with three tickers, task 0 gets the first and third,
                    // task 1 the second, whatever their request counts.
                    requestsByTask[requestPassCount % requestsByTask.Length].AddRange(request.Value);
                    ++requestPassCount;
                }
            }

            // One raw fetcher instance is shared by all tasks.
            IRawFqlFetcher fqlFetcher = new FqlApiFqlFetcher(_loggingService);

            var fetcherTasks = new List<Task<Dictionary<FqlRequest, List<object>>>>();
            foreach (var requestList in requestsByTask)
            {
                if (!requestList.Any())
                {
                    continue;
                }

                // The tasks run with CancellationToken.None, so cancelling only stops the wait
                // below, not the fetches themselves. Every task reuses the same initial request
                // list.
                var fetcherTask = FetcherTaskExtension.Run(() => fqlFetcher.Execute(initialFqlRequests, requestList, !fqlRequests.CanUseCache), CancellationToken.None);
                fetcherTasks.Add(fetcherTask);
            }

            try
            {
                var tasksInArray = fetcherTasks.ToArray();
                // The wait observes cancelToken; cancellation throws OperationCanceledException
                // and leads to the NA fill.
                Tasks.WhenAll(tasksInArray).Wait(cancelToken);
            }
            catch (OperationCanceledException)
            {
                // After NA filling, execution returns without reading any task's Result, so the
                // NA values stay in place.
                PopulateRequestsWithNA(fqlRequests);
                return;
            }

            foreach (var fetcherTask in fetcherTasks)
            {
                foreach (var fetchedRequest in fetcherTask.Result.Keys)
                {
                    List<object> responseValue;
                    // The key comes from the same dictionary, so this lookup only fails if the
                    // dictionary changes meanwhile.
                    if (!fetcherTask.Result.TryGetValue(fetchedRequest,out responseValue))
                    {
                        throw new InvalidDataException("FqlFetcher failed to process an FqlRequest!");
                    }
                    // The indexer throws if a fetched request is not in the group; only requests
                    // taken from the group are fetched.
                    fqlRequests.Requests[fetchedRequest].Response = responseValue;
                }
            }
        }

        /// <summary>
        /// Populates all requests in the given group with a response of NA.
        /// </summary>
        /// <param name="fqlGroup">Group to populate with NA.</param>
        public static void PopulateRequestsWithNA(FqlGroup fqlGroup)
        {
            Contract.Requires(fqlGroup != null);

            // Keys are copied first because assigning through the indexer while enumerating the
            // live key collection would throw.
            foreach (var request in fqlGroup.Requests.Keys.ToList())
            {
                fqlGroup.Requests[request] = new FqlResponse(new[] { NA.Val });
            }
        }

        /// <summary>
        /// Sets the identifier of the calendar that FQL should use in contexts where a calendar is needed and not specified.
        /// </summary>
        /// <param name="calendar">FqlFetcher will keep a reference to this id (if supplied) and will use the value when FqlFormulas.SetCalendar(calendar) is executed </param>
        public void SetCalendar(string calendar)
        {
            // Only read when Execute builds the calendar request, so a change takes effect on the
            // next Execute.
            this._calendar = calendar;
        }

        private string _calendar = string.Empty;
        private readonly ILoggingService _loggingService;

        private const string SetDatePolicyToTickerLocalFql = "SET_DATE_POLICY(,'LOCALON')";

        #region public Constructors - creates FqlFetcher objects.
        /// <summary>
        /// Constructor of <see cref="FqlFetcher"/> objects.
        /// </summary>
        public FqlFetcher()
        {
            // Leaves _calendar at its initialiser, an empty string.
            this._loggingService = new DefaultLoggingService();
        }

        /// <summary>
        /// Constructor of <see cref="FqlFetcher"/> objects.
        /// </summary>
        /// <param name="loggingService">Service for logging.</param>
        public FqlFetcher(ILoggingService loggingService)
        {
            Contract.Requires(loggingService != null);

            _calendar = System.String.Empty;
            this._loggingService = loggingService;
        }
        #endregion
    }
}
