/*
 * Serves intraday requests by combining a one-off time-and-sales fetch and snapshot request with
 * ongoing real-time subscriptions, then binning and currency-converting results before handing
 * them back to each request. ExecuteAsync runs each group on a tracked background task. That task
 * looks up ticker metadata, splits every request into time-sales and snapshot subrequests, waits
 * for the time-sales fetch, then builds responses and subscribes requests that need real-time
 * data. Real-time callbacks bin and convert each batch; once a tick passes the request's end time,
 * they queue its cancellation and trim the later ticks. Dispose cancels the shared token, waits
 * for pending tasks and cancels every remaining subscription.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using System.Diagnostics.Contracts;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.FdfApiWrapper;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.Intraday.FxRateConversion;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.Intraday.RealTimeBinning;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.RealTime;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.TickerMetadata;
using BelreVo.Platform.Application.ICS.Utilities;
using BelreVo.Interop.EvdaRex;

namespace BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.Intraday
{
    /// <summary>
    /// Dispose releases the fx converter and the token source this class creates itself; it does
    /// not dispose the fetchers passed into the constructor.
    /// </summary>
    internal sealed class IntradayFetcher : IDisposable
    {
        private readonly IRTDataFetcher _realTimeFetcher;
        private readonly ITimeSalesFetcher _timeSalesFetcher;
        private readonly IHistoricalFetcher _fqlFetcher;
        private readonly TickerMetadataFetcher _tickerMetadataFetcher;

        private readonly FieldTypeCache _fieldTypeCache;

        /// <summary>
        /// Held by both ExecuteAsync and Dispose, so no new task can be added to the pending set
        /// once Dispose has cancelled the token and started waiting.
        /// </summary>
        private readonly object _cancelationTokenSourceLock = new object();
        /// <summary>
        /// Linked to the caller's token, so either the caller's cancellation or Cancel on this
        /// source in Dispose cancels _cancellationToken.
        /// </summary>
        private readonly CancellationTokenSource _cancellationTokenSource;
        private readonly CancellationToken _cancellationToken;

        /// <summary>
        /// Caller-supplied queue through which real-time results, request cancellations and
        /// tick-completion notifications are handed off instead of being run inline.
        /// </summary>
        private readonly Fetcher_Delegates.QueueActionDelegate _queueAction;
        private readonly Action _onRealTimeTickUpdateCompleted;

        /// <summary>
        /// Guards _subscribedRequests, which is touched by AddRealTimeRequest, by Cancel event
        /// handlers and by Dispose, possibly from different threads.
        /// </summary>
        private readonly object _allSubscriptionsLock = new object();

        /// <summary>
        /// Maps each subscribed request to the id the real-time fetcher returned for it; that id is
        /// needed to cancel the subscription later.
        /// </summary>
        private readonly Dictionary<IntradayRequest, int> _subscribedRequests = new Dictionary<IntradayRequest, int>();

        private readonly IntradayFxRateConvertersManager _fxRateConverter;

        private readonly BinnerCollectionManager _binner;

        /// <summary>
        /// In-flight wrapper tasks from ExecuteAsync, awaited by Dispose; the bool value is unused,
        /// and a continuation removes each task when it finishes.
        /// </summary>
        private readonly ConcurrentDictionary<Task, bool> _pendingExecutingTasks = new ConcurrentDictionary<Task, bool>();

        private bool _disposed;

        /// <summary>
        /// Only the real-time and time-sales fetchers are told; the historical fetcher is not.
        /// </summary>
        public void SetIsOffHour(bool offHour)
        {
            _realTimeFetcher.SetIsOffHour(offHour);
            _timeSalesFetcher.SetIsOffHour(offHour);
        }

        /// <summary>
        /// Passes CancellationToken.None, so with this overload work is cancelled only through
        /// Dispose.
        /// </summary>
        public IntradayFetcher(IRTDataFetcher rtFetcher,
                               ITimeSalesFetcher tsFetcher,
                               IHistoricalFetcher fqlFetcher,
                               string fidMapLocation, 
                               Fetcher_Delegates.QueueActionDelegate queueAction,
                               Action onUpdateComplete)
            : this(rtFetcher, tsFetcher, fqlFetcher, fidMapLocation, queueAction, onUpdateComplete, CancellationToken.None)
        {
        }

        public IntradayFetcher(IRTDataFetcher rtFetcher,
                               ITimeSalesFetcher tsFetcher,
                               IHistoricalFetcher fqlFetcher,
                               string fidMapLocation, 
                               Fetcher_Delegates.QueueActionDelegate queueAction,
                               Action onUpdateComplete,
                               CancellationToken cancellationToken)
        {
            Contract.Requires(rtFetcher != null);
            Contract.Requires(tsFetcher != null);
            Contract.Requires(fqlFetcher != null);
            Contract.Requires(queueAction != null);
            Contract.Requires(onUpdateComplete != null);
            Contract.Requires(cancellationToken != null);

            _cancellationTokenSource = CancellationTokenSource.CreateLinkedTokenSource(cancellationToken,
                new CancellationTokenSource().Token);
            _cancellationToken = _cancellationTokenSource.Token;

            // set up fetches
            _realTimeFetcher = rtFetcher;
            _timeSalesFetcher = tsFetcher;

            // Field types from the fid map at this location are cached and shared by the fx
            // converter and by the typing of NA values.
            var fidMapInfo = new FidsInfoServiceWrapper(fidMapLocation);
            _fieldTypeCache = new FieldTypeCache(fidMapInfo);

            _fqlFetcher = fqlFetcher;
            // Metadata lookups go through the same real-time and historical fetchers this class
            // uses.
            _tickerMetadataFetcher = new TickerMetadataFetcher(_realTimeFetcher, _fqlFetcher);

            _fxRateConverter = new IntradayFxRateConvertersManager(_fieldTypeCache, _tickerMetadataFetcher, rtFetcher, tsFetcher);
            _binner = new BinnerCollectionManager();

            _queueAction = queueAction;
            _onRealTimeTickUpdateCompleted = onUpdateComplete;
            // Stays subscribed for the object's lifetime; Dispose unhooks it.
            _realTimeFetcher.OneTimerTickCompleted += OnTickCompleted;
        }

        /// <summary>
        /// Marks the group fetched and gives every request a response in which each field's
        /// time-sales name maps to a single untyped NA value, without contacting any fetcher.
        /// </summary>
        public static void PopulateRequestsWithNA(IntradayGroup intradayGroup)
        {
            Contract.Requires(intradayGroup != null);

            intradayGroup.FetchingStatus = FetchingStatus.Fetched;

            // The keys are copied into a list first, so the loop does not enumerate Requests while
            // responses are being registered into the group.
            foreach (var request in intradayGroup.Requests.Select(kvp=>kvp.Key).ToList())
            {
                var response = new IntradayResponse();
                
                foreach (var fieldInfo in request.Fields)
                {
                    response.SetResponse(fieldInfo.TimeSalesField, new[] { ResultData.NaData }); 
                }

                intradayGroup.RegisterResponseToExistingRequest(request, response);
            }
        }

        [SuppressMessage("ReSharper", "ImplicitlyCapturedClosure")]
        public Task ExecuteAsync(IntradayGroup group)
        {
            lock (_cancelationTokenSourceLock)
            {
                if (!group.Requests.Any() || _cancellationToken.IsCancellationRequested)
                {
                    group.FetchingStatus = FetchingStatus.Fetched;
                    return Tasks.NoOp;
                }
                
                //Fire and forget real time request
                var waitForExecuteAsyncTask = new Action(()=>{
                    var task = ExecuteAsyncImpl(group);
                    try
                    {
                        task.Wait(_cancellationToken);
                    }
                    catch (OperationCanceledException)
                    {
                        group.FetchingStatus = FetchingStatus.Fetched;
                    }
                    
                }).Run(_cancellationToken);

                // The task is added before the continuation is attached, so its removal always
                // comes after the add, even if the task has already finished.
                _pendingExecutingTasks.TryAdd(waitForExecuteAsyncTask, true);
                waitForExecuteAsyncTask.ContinueWith(antecedent =>
                {
                    _pendingExecutingTasks.TryRemove(waitForExecuteAsyncTask, out var _);
                }, CancellationToken.None, TaskContinuationOptions.ExecuteSynchronously, TaskScheduler.Default);

                return waitForExecuteAsyncTask;
            }
        }

        /// <summary>
        /// Requires the group to be in BeforeFetch. Empty and cancelled groups are checked again
        /// because the token may be cancelled between scheduling and running.
        /// </summary>
        private Task ExecuteAsyncImpl(IntradayGroup group)
        {
            Contract.Requires(group != null);

            Contract.Assert(group.FetchingStatus == FetchingStatus.BeforeFetch);
            group.FetchingStatus = FetchingStatus.Fetching;

            if (!group.Requests.Any() || _cancellationToken.IsCancellationRequested)
            {
                group.FetchingStatus = FetchingStatus.Fetched;
                return Tasks.NoOp;
            }

            // Metadata for all tickers is fetched once up front; the execution context hands each
            // request its ticker's metadata, such as the exchange time zone.
            var tsp = _tickerMetadataFetcher.GetMetadata(group.Requests.Select(x=> x.Key.Ticker));

            var ieg = new InternalExecutionGroup(group, new TimeSalesGroup(), new SnapshotGroup());
            var ectx = new ExecutionContext(tsp);

            // Fills the time-sales and snapshot groups; this must happen before either is executed
            // below.
            RequestUpdate(ieg, ectx);

            var tsTask = _timeSalesFetcher.ExecuteAsync(ieg.TimeSalesGroup);

            // Snapshots are requested but not awaited; their results are read later inside the
            // real-time callbacks that use the snapshot group.
            _realTimeFetcher.RequestSnapshots(ieg.SnapshotGroup);

            // Responses are built only after the time-sales task finishes, and the group is marked
            // fetched after that.
            return tsTask.FetcherContinueWith(t =>
            {
                ProcessUpdate(ieg, ectx);
                group.FetchingStatus = FetchingStatus.Fetched;
            });
        }

        // Generate Request(s) for time sales and snapshot 
        private void RequestUpdate(InternalExecutionGroup ieg, ExecutionContext ectx)
        {
            Contract.Requires(ieg != null);
            Contract.Requires(ectx != null);

            foreach (var kvp in ieg.IntradayGroup.Requests)
            {
                var request = kvp.Key;

                var rctx = ectx.RegisterRequest(request);
                // Runs before fx injection and subrequest generation so that both see the added
                // fields.
                InjectRequiredFieldsIfMissing(request);

                var validForConversion = true;
                if (_fxRateConverter.ShouldInjectFxRatesRequests(rctx))
                {
                    validForConversion = _fxRateConverter.InjectFxRatesRequests(rctx, ieg);
                }

                if (!validForConversion)
                {
                    // The context is replaced, not mutated, so ProcessUpdate reads the invalid
                    // flag through the execution context.
                    ectx.SetRequestContext(request, rctx.With(isRequestValid: validForConversion));
                    continue;
                }
                
                IntradayFetcherHelper.InjectTimeSalesOrSnapshotRequests(rctx, ieg);
            }
        }

        private void ProcessUpdate(InternalExecutionGroup ieg, ExecutionContext ectx)
        {
            Contract.Requires(ieg != null);
            Contract.Requires(ectx != null);

            var intradayGroup = ieg.IntradayGroup;
            var tsGroup = ieg.TimeSalesGroup;

            // Fx responses are extracted first, because the time-sales conversion below depends on
            // them.
            _fxRateConverter.ExtractFxRateResponses(intradayGroup, ieg);

            // Keys are copied into an array before responses are registered back into the group.
            foreach (var request in intradayGroup.Requests.Select(kvp => kvp.Key).ToArray())
            {
                var rctx = ectx.GetRequestContextOrThrow(request);
                
                var response = rctx.Response;
                var metadata = rctx.TickerMetadata;

                // An invalid request gets a faulted real-time status if it needed real time, plus
                // typed NA values for its time-sales fields; binning and subscription are skipped.
                if (!rctx.IsRequestValid)
                {
                    if (request.NeedsRealTimeRequest)
                    {
                        response.RealTimeRequestStatus = RealTimeRequestStatus.CreateSubscribeFaultedStatus("Request does not support currency conversion.");
                    }

                    InjectNaValuesToResponseForTimeSalesField(request, response);
                    intradayGroup.RegisterResponseToExistingRequest(request, response);
                    continue;
                }

                var exchangeTimezone = metadata.ExchangeTimeZone;

                // Binning uses the exchange time zone. Each valid request is registered here, and
                // time-sales-only requests are removed again below.
                _binner.AddRequest(request, exchangeTimezone);

                if (request.NeedsTimeSalesRequest)
                {
                    var timeSalesResponse = IntradayFetcherHelper.GenerateRawIntradayResponse(rctx, ieg);

                    // Order matters: raw ticks are binned first, and the binned values are then
                    // converted.
                    timeSalesResponse = _binner.BinTimeSalesResult(request, timeSalesResponse);

                    timeSalesResponse = _fxRateConverter.ConvertFxRateForTimeSalesResult(request, timeSalesResponse);

                    response.SetResponse(timeSalesResponse);

                    // No real-time callback will use the state of a time-sales-only request, so
                    // its binner and converter entries are dropped now; other requests keep theirs
                    // until their subscription is cancelled.
                    if (!request.NeedsRealTimeRequest)
                    {
                        _binner.RemoveRequest(request);
                        _fxRateConverter.RemoveRequest(request);
                    }
                }
                // Called for every valid request; AddRealTimeRequest itself returns early for
                // requests that need no real-time data.
                AddRealTimeRequest(rctx, ieg.SnapshotGroup);
                intradayGroup.RegisterResponseToExistingRequest(request, response);
            }

            // The time-sales group's service response is copied onto the intraday group.
            intradayGroup.ServiceRequestResponse = tsGroup.ServiceRequestResponse;
        }

        /// <summary>
        /// Handles a request's Cancel event and is also called from Dispose. The entry is removed
        /// under the lock, and the handler unhooks itself. The fetcher subscription, converter
        /// state and binner state are then cleared outside the lock.
        /// </summary>
        private void CancelRealTimeSubscription(object sender, IntradayCancellationEventArgs args)
        {
            var request = args.Request;
            int requestId;

            lock (_allSubscriptionsLock)
            {
                if (_subscribedRequests.TryGetValue(request, out requestId))
                {
                    _subscribedRequests.Remove(request);
                }
            }

            request.Cancel -= CancelRealTimeSubscription;

            _realTimeFetcher.CancelRequest(requestId);
            _fxRateConverter.RemoveRequest(request);
            _binner.RemoveRequest(request);
        }

        // Creates a new real-time request for a given ticker given exchange time-zone and pricing start/end times.
        // If need to cancel, automatically cancel the request when the callback is invoked.
        private void AddRealTimeRequest(RequestExecutionContext rctx, SnapshotGroup ssGroup)
        {
            // A request is subscribed at most once. If it is already in the dictionary, it returns
            // without hooking Cancel again or changing the response status.
            Contract.Requires(rctx != null);

            var ir = rctx.Request;
            if (!ir.NeedsRealTimeRequest)
            {
                return;
            }

            // A request that is already cancelled is never subscribed.
            if (ir.Status == IntradayRequestStatus.Cancelled)
            {
                return;
            }

            lock (_allSubscriptionsLock)
            {
                if (!_subscribedRequests.ContainsKey(ir))
                {
                    _realTimeFetcher.AddRequest(
                        new RTRequest(ir.Ticker,
                                      new HashSet<string>(
                                                          ir.Fields.Select(x => x.RealTimeField))),
                        (result, onComplete) => {
                            // Callbacks can still arrive after cancellation. Those batches, like
                            // errored or empty ones, are dropped without invoking onComplete.
                            if (ir.Status == IntradayRequestStatus.Cancelled)
                            {
                                return;
                            }

                            if (result.Error || !result.Any())
                            {
                                return;
                            }

                            var rtResult = IntradayFetcherHelper.GenerateRawRealTimeResponse(rctx, ssGroup, result);

                            rtResult = _binner.BinRealTimeResult(ir, rtResult);

                            rtResult = _fxRateConverter.ConvertFxRateForRealTimeResult(ir, rtResult);

                            // When a tick passes the end time, cancellation is queued instead of
                            // run inline, and this batch is cut back to the ticks at or before the
                            // end.
                            if (NeedToCancelRealTimeRequest(ir, rtResult))
                            {
                                _queueAction.Invoke(ir.CancelRequest);
                                rtResult = TrimCanceledTicksFromResult(ir, rtResult);
                            }
                            
                            // The callback is queued after the cancellation, using the trimmed
                            // result.
                            _queueAction.Invoke(()=> ir.RealTimeCallBack.Invoke(rtResult));
                            onComplete.Invoke();
                        },
                        out var requestId);
                    // The id is stored under the same lock as the ContainsKey check, so two
                    // concurrent calls cannot both subscribe the same request.
                    _subscribedRequests.Add(ir, requestId);
                }
                else
                {
                    return;
                }
            }

            // Hooked only after a new subscription; CancelRealTimeSubscription unhooks it.
            ir.Cancel += CancelRealTimeSubscription;

            rctx.Response.RealTimeRequestStatus = RealTimeRequestStatus.CreateSubscribedStatus();
        }

        /// <summary>
        /// Forwards each completed real-time timer tick to the caller's callback, through the queue
        /// when one is set.
        /// </summary>
        private void OnTickCompleted(object sender, OneTimerTickCompletedEventArgs args)
        {
            Contract.Requires(sender != null);
            Contract.Requires(args != null);

            if (_queueAction != null)
            {
                _queueAction.Invoke(_onRealTimeTickUpdateCompleted);
            }
            else
            {
                _onRealTimeTickUpdateCompleted.Invoke();
            }
        }

        /// <summary>
        /// Does nothing for requests without time-sales. Otherwise each field gets a single NA
        /// typed by its cached field type: date fields get a DateTime NA, decimal and price fields
        /// a double NA, integer fields an int NA, and any other field an untyped NA.
        /// </summary>
        private void InjectNaValuesToResponseForTimeSalesField(IntradayRequest request, IntradayResponse response)
        {
            Contract.Requires(request != null);
            Contract.Requires(response != null);

            if (!request.NeedsTimeSalesRequest)
            {
                return;
            }

            foreach (var item in request.Fields)
            {
                var fieldType = _fieldTypeCache.GetFieldType(item);
                ResultData resultData;

                switch (fieldType)
                {
                    case FieldType.DateTime:
                    case FieldType.RT_DateType:
                    {
                        resultData = ResultData<DateTime>.NaData;
                        break;
                    }
                    case FieldType.RT_DecimalType:
                    case FieldType.RT_PriceType:
                    {
                        resultData = ResultData<double>.NaData;
                        break;
                    }
                    case FieldType.RT_IntegerType:
                    {
                        resultData = ResultData<int>.NaData;
                        break;
                    }
                    default:
                    {
                        resultData = ResultData.NaData;
                        break;
                    }
                }

                response.SetResponse(item.TimeSalesField, new[] { resultData });
            }
        }

        /// <summary>
        /// Never cancels on errored, empty or snapshot results. It also never cancels when the end
        /// time carries neither date nor time, or when the batch has no non-NA LAST_DATE_TIME_1
        /// value.
        /// </summary>
        private bool NeedToCancelRealTimeRequest(IntradayRequest ir, RTResult original)
        {
            Contract.Requires(ir != null);
            Contract.Requires(original != null);

            if (original.Error || !original.Any() || original.ContainsSnapshotMessageResults)
            {
                return false;
            }
            
            var tsEndDateTime = ir.EndTime.TimeSalesDateTime;

            if (!tsEndDateTime.HasTimeInfo && !tsEndDateTime.HasDateInfo)
            {
                return false;
            }

            // The last non-NA date-time in the batch is the one compared against the end time.
            var lastDateTimeResult = original.GetResultsOf("LAST_DATE_TIME_1").LastOrDefault(x => x.Value != NA.Val);
            if (lastDateTimeResult == null)
            {
                return false;
            }

            var lastDateTime = lastDateTimeResult.ValueAs<DateTime>();

            // For example, with a time-only end of 16:00, a last tick at 16:00:05 compares greater
            // by TimeOfDay, so the request is cancelled, while a tick at 15:59 keeps it.
            var compare = GetComparatorForDateTime(tsEndDateTime);

            // A tick at or before end keeps the subscription; one after end cancels it, compared
            // at the end time's precision.
            if (compare(lastDateTime, tsEndDateTime.DateTime) <= 0)
            {
                return false;
            }

            return true;
        }

        /// <summary>
        /// Keeps the prefix of ticks up to the last one at or before the end time. With tick times
        /// 15:58, 15:59 and 16:01 and an end of 16:00, idx is 1, so the first two values of every
        /// request field are kept. If no tick qualifies, an empty result is returned.
        /// </summary>
        private RTResult TrimCanceledTicksFromResult(IntradayRequest ir, RTResult original)
        {
            var tsDateTime = ir.EndTime.TimeSalesDateTime;
            var dtCompare = GetComparatorForDateTime(tsDateTime);

            var dateTimes = (from dt in original.GetResultsOf("LAST_DATE_TIME_1")
                             select dt.ValueAs<DateTime>()
                            ).ToList();

            var idx = dateTimes.FindLastIndex(x => dtCompare(x, tsDateTime.DateTime) <= 0);

            if (idx < 0)
            {
                return new RTResult();
            }

            // The trimmed result is marked as not errored and keeps the original's snapshot flag.
            var trimmedRtResult = new RTResult(new Dictionary<FIDS, IEnumerable<ResultData>>(), false, original.ContainsSnapshotMessageResults);
            foreach (var fieldInfo in ir.Fields)
            {
                // Each field is cut with the same idx, which assumes its values line up with the
                // date-time list.
                trimmedRtResult.SetResult(fieldInfo.RealTimeField, original.GetResultsOf(fieldInfo.RealTimeField).ToList().GetRange(0, idx + 1));
            }
            return trimmedRtResult;
        }

        /// <summary>
        /// With date only, just the Date parts are compared; with time only, just TimeOfDay. With
        /// both, or neither, the full DateTime is compared, so with a date-only end every tick on
        /// that day counts as not after it.
        /// </summary>
        private Func<DateTime, DateTime, int> GetComparatorForDateTime(TimeSalesDateTime dt)
        {
            Func<DateTime, DateTime, int> comparator;

            if (dt.HasDateInfo && !dt.HasTimeInfo)
            {
                comparator = (dt1, dt2) => DateTime.Compare(dt1.Date, dt2.Date);
            }
            else if (!dt.HasDateInfo && dt.HasTimeInfo)
            {
                comparator = (dt1, dt2) => TimeSpan.Compare(dt1.TimeOfDay, dt2.TimeOfDay);
            }
            else
            {
                comparator = DateTime.Compare;
            }
            return comparator;
        }

        /// <summary>
        /// Appends the date-time and price field infos to every request's fields, whatever the
        /// request already holds.
        /// </summary>
        private static void InjectRequiredFieldsIfMissing(IntradayRequest request)
        {
            Contract.Requires(request != null);

            var fields = request.Fields;

            fields.Add(IntradayFieldInfo.IntradayDateTimeFieldInfo);
            fields.Add(IntradayFieldInfo.IntradayPriceFieldInfo);
        }

        /// <summary>
        /// Cancels pending work and real-time subscriptions, removes registered events in this class and disposes the currency converter.
        /// </summary>
        public void Dispose ()
        {
            // The flag is set only at the end of a completed Dispose, inside the lock.
            if (_disposed)
            {
                return;
            }

            lock (_cancelationTokenSourceLock)
            {
                // Cancelling first makes each wrapper's Wait throw, so pending tasks finish
                // promptly before they are awaited.
                _cancellationTokenSource.Cancel(throwOnFirstException : true);
                WaitForAllPendingExecutingTasks();
                Dictionary<IntradayRequest, int> subscribedRequestCopy;
                lock (_allSubscriptionsLock)
                {
                    // Copied under the lock because CancelRealTimeSubscription takes the same lock
                    // and removes entries while the loop runs.
                    subscribedRequestCopy = _subscribedRequests.ToDictionary(x => x.Key, x => x.Value);
                }

                foreach (var subscribedRequest in subscribedRequestCopy)
                {
                    var ir = subscribedRequest.Key;
                    CancelRealTimeSubscription(this, new IntradayCancellationEventArgs(ir));
                }
                
                _realTimeFetcher.OneTimerTickCompleted -= OnTickCompleted;

                _fxRateConverter.Dispose();
                // The token source is disposed only after every task that used its token has been
                // awaited.
                _cancellationTokenSource.Dispose();
                _disposed = true;
            }
        }

        /// <summary>
        /// Waits for every tracked wrapper task. Cancellation exceptions are swallowed, and any
        /// other inner exception is rethrown by Handle.
        /// </summary>
        private void WaitForAllPendingExecutingTasks()
        {
            try
            {
                Tasks.WhenAll(_pendingExecutingTasks.Keys.ToArray()).Wait();
            }
            catch (AggregateException ae)
            {
                ae.Handle(ex => ex is OperationCanceledException);
            }
        }
    }
}
