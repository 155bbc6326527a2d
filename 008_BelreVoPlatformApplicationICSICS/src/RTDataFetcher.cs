/*
 * Serves real-time field data for tickers to callers. Requests are grouped into one feed
 * subscription per FdfRequest key, and results reach callers on a dedicated timer thread.
 * AddRequest registers a callback and subscribes on the first request for a key. Feed messages
 * arrive through fdf_OnMessage and are stored on the shared RTRequestsInfo, and a 250 ms tick
 * collects result and callback pairs under _requestsLock, then runs the callbacks outside it.
 * Snapshot batches go to the snapshot service first and fall back to feed subscriptions.
 * FlushMessages completes on a later tick once nothing is left to deliver; the constructor hooks
 * events and starts the timer thread, and Dispose undoes both.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Threading;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.FdfApiWrapper;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.RealTime;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.SnapshotService;
using BelreVo.Interop.EvdaRex;

namespace BelreVo.Platform.Application.ICS.ICS_Data_Fetcher
{
    public class RTDataFetcher : IRTDataFetcher, IDisposable
    {
        /// <summary>
        /// Read from the user-scope environment; only the exact value "1" turns Disabled on, which
        /// makes every new request fail in SetupConnection.
        /// </summary>
        private const string _environmentVar = "ICS_REAL_TIME";

        /// <summary>
        /// Static cache shared by all instances; null until Disabled is first read, after which the
        /// variable is not read again.
        /// </summary>
        private static bool? _disabled;

        /// <summary>
        /// Starts true; handed to results as their off-hour flag, and while false, OnFdfMessage
        /// drops closed messages for streaming (non-snapshot) requests.
        /// </summary>
        private bool _isOffHour;

        /// <summary>
        /// Guards _liveRequests, _canceledRequests and _numberOfRequests, which are touched from
        /// caller threads, the feed message handler and the timer thread.
        /// </summary>
        private readonly object _requestsLock;

        /// <summary>
        /// One entry per distinct FdfRequest (ticker plus snapshot flag), holding every app request
        /// that shares that feed subscription; removed when its reference count reaches zero or its
        /// snapshot finishes.
        /// </summary>
        private readonly Dictionary<FdfRequest, RTRequestsInfo> _liveRequests;

        /// <summary>
        /// Finished snapshot subscriptions moved out of _liveRequests by OnFdfMessage; the next
        /// timer tick drains their pending results once and clears the list.
        /// </summary>
        private readonly List<RTRequestsInfo> _canceledRequests;

        /// <summary>
        /// Source of request ids and app tags; pre-incremented under the lock, so the first tag is
        /// 1; Disconnect resets it to 0.
        /// </summary>
        private int _numberOfRequests;

        private readonly BelrevoDataFeedApiWrapper _fdf;

        private readonly IFdsSnapshotService _snapshotService;

        private readonly FidsInfoServiceWrapper _fidsInfoService;

        /// <summary>
        /// Monitor used for the Wait/Pulse handshake between the constructor and the timer thread.
        /// </summary>
        private object _initSyncObject;

        private bool _isInitialized;

        private Thread _timerThread;

        private Dispatcher _dispatcher;

        private DispatcherTimer _timer;

        // message handling

        private IRT_Message _lastFdfMessage;

        /// <summary>
        /// Marker returned by the feed flush; a tick treats delivery as finished only when the last
        /// received message is this same object.
        /// </summary>
        private IRT_Message _lastFlushedMessage;

        /// <summary>
        /// Pending flush completion, created by FlushMessages and completed then nulled by a tick;
        /// concurrent FlushMessages calls share it while it is pending.
        /// </summary>
        private TaskCompletionSource<bool> _flushMessages;

        /// <summary>
        /// Guards _flushMessages, _lastFdfMessage and _lastFlushedMessage.
        /// </summary>
        private readonly object _flushLock;

        private static bool Disabled
        {
            get
            {
                if (!_disabled.HasValue)
                {
                    _disabled = System.Environment.GetEnvironmentVariable(RTDataFetcher._environmentVar, EnvironmentVariableTarget.User) == "1";
                }
                return _disabled.GetValueOrDefault();
            }
        }

        /// <summary>
        /// Raised on the timer thread after a tick in which at least one callback invoked the
        /// update action it was given.
        /// </summary>
        public event EventHandler<OneTimerTickCompletedEventArgs> OneTimerTickCompleted;

        /// <summary>
        /// Hooks the message event before the timer thread starts and returns only after that
        /// thread has created the dispatcher and timer; no connection is opened here,
        /// SetupConnection does that on the first request.
        /// </summary>
        public RTDataFetcher(IFdfWrapper fdfWrapper, IFdsSnapshotService snapshotService, FidsInfoServiceWrapper fidsInfoService, bool upgradeToFsByDefault)
        {
            Contract.Requires(fdfWrapper != null);
            Contract.Requires(snapshotService != null);
            Contract.Requires(fidsInfoService != null);
            _isOffHour = true;
            _requestsLock = new object();
            _liveRequests = new Dictionary<FdfRequest, RTRequestsInfo>();
            _canceledRequests = new List<RTRequestsInfo>();
            _initSyncObject = new object();
            _flushLock = new object();
            _fdf = new BelrevoDataFeedApiWrapper(fdfWrapper, upgradeToFsByDefault);
            _snapshotService = snapshotService;
            _fidsInfoService = fidsInfoService;
            HandleEventsHooks(false);
            InitializeTimerThread();
        }

        public void SetIsOffHour(bool offhour)
        {
            _isOffHour = offhour;
        }

        public void RequestSnapshots(SnapshotGroup group)
        {
            // An empty group returns before the service is called; a failed service response hands
            // the whole group to the feed fallback.
            Contract.Requires(group != null, "requests != null");

            List<RTSnapshotRequest> requestList = group.GetAllRequests().ToList();

            if (!requestList.Any())
            {
                return;
            }

            IEnumerable<SnapshotServiceRequest> requests = requestList
                .Select(
                    r =>
                        SnapshotServiceRequest.Create(
                            r.Request.Ticker,
                            r.Request.Fieldnames,
                            _fidsInfoService));

            // The requests are put into a HashSet and sent in one batch.
            var response = _snapshotService.RequestSnapshots(new HashSet<SnapshotServiceRequest>(requests));

            if (!response.IsSuccessful)
            {
                RequestSnapshotsFailback(group);
                return;
            }

            foreach (var snapshotRequest in requestList)
            {
                string ticker = snapshotRequest.Request.Ticker;
                SnapshotServiceResponse.TickerResponse tickerResponse = response.GetTickerResponse(ticker);
                var responseFields = new Dictionary<FIDS, string>();

                // Returned field names that do not map to a FIDS value are dropped; a later field
                // mapping to the same FIDS overwrites the earlier value.
                foreach (var returnField in tickerResponse.Fields)
                {
                    FIDS fid;

                    if (FidsInfoServiceWrapper.TryGetFid(returnField, out fid))
                    {
                        string value = tickerResponse.GetFieldValueOrDefault(returnField);
                        responseFields[fid] = value;
                    }
                }

                // Built only to reuse the request's result conversion, so its field set is the
                // fields actually returned, not the ones asked for.
                var reqInfo = new RTAppRequest(_fidsInfoService, new FdfRequest(ticker, true), responseFields.Keys);

                var result = new RTResult();

                if (response.IsSuccessful)
                {
                    var dataService = new RealTimeMessageAdapter(responseFields);

                    reqInfo.SetExtraInfo(dataService, _isOffHour);
                    reqInfo.SetResult(dataService);
                    result = reqInfo.GetResult().Item1;
                }

                // Each request in the group gets a result, empty if nothing was converted.
                group.Set(snapshotRequest, result);
            }
        }

        /// <summary>
        /// Subscribes each request as a snapshot on the feed and blocks up to 5000 ms in total. For
        /// example, if AddRequestCore fails for all requests (disabled, disposed or not connected),
        /// no task ever completes, the wait runs the full 5 s and every request gets an empty
        /// RTResult.
        /// </summary>
        private void RequestSnapshotsFailback(SnapshotGroup group)
        {
            List<RTSnapshotRequest> snapshotRequests = group.GetAllRequests().ToList();
            var snapshotRequestTasks = new Dictionary<RTSnapshotRequest, TaskCompletionSource<RTResult>>();

            foreach (var snapshotRequest in snapshotRequests)
            {
                var tcs = new TaskCompletionSource<RTResult>();
                snapshotRequestTasks[snapshotRequest] = tcs;

                int appTag;
                // The callback ignores its second argument, so these deliveries never mark a tick
                // as updated; TrySetResult keeps only the first result delivered.
                AddRequestCore(snapshotRequest.Request, (result, _) => tcs.TrySetResult(result), true, out appTag);
            }

            Task[] tasks = snapshotRequestTasks.Values.Select(tcs => tcs.Task).ToArray();

            // The timeout result is not checked; unfinished requests are handled case by case
            // below.
            Tasks.WhenAll(tasks).Wait(5000);

            foreach (var taskInfo in snapshotRequestTasks)
            {
                var request = taskInfo.Key;
                var data = new RTResult();

                // Only completed tasks contribute, and a null result is replaced by an empty one.
                if (taskInfo.Value.Task.Status == TaskStatus.RanToCompletion)
                {
                    data = taskInfo.Value.Task.Result ?? new RTResult();
                }

                group.Set(request, data);
            }
        }

        /// <summary>
        /// The callback runs on the timer thread with the result and an action it calls to report
        /// an update; returns false with appTag left at -1 when no connection can be set up.
        /// </summary>
        public bool AddRequest(RTRequest request, Action<RTResult, Action> call, out int appTag)
        {
            Contract.Requires(request != null, "request != null");
            Contract.Requires(call != null, "call != null");

            return AddRequestCore(request, call, false, out appTag);
        }

        private bool AddRequestCore(RTRequest request, Action<RTResult, Action> call, bool isSnapshotRequest, out int appTag)
        {
            appTag = -1;

            if (!SetupConnection())
            {
                return false;
            }

            // SYMBOL and TSTAMP are always subscribed, then the requested fields that map to a
            // FIDS value are added; the set removes duplicates.
            var fidNumbers = new HashSet<FIDS>
            {
                // This request must add these two fields at the start.
                FIDS.SYMBOL,
                FIDS.TSTAMP
            };

            foreach (var fieldName in request.Fieldnames)
            {
                FIDS fid;
                if (FidsInfoServiceWrapper.TryGetFid(fieldName, out fid) &&
                    !fidNumbers.Contains(fid))
                {
                    fidNumbers.Add(fid);
                }
            }

            // Requests whose FdfRequest keys compare equal share one RTRequestsInfo and one feed
            // subscription.
            var fdfReq = new FdfRequest(request.Ticker, isSnapshotRequest);

            bool isNewSubscription = false;

            lock (_requestsLock)
            {
                int requestId = ++_numberOfRequests;

                var requestInfo = new RTAppRequest(_fidsInfoService, fdfReq, fidNumbers, requestId, call);

                RTRequestsInfo fdfRequestInfo;
                if (!_liveRequests.TryGetValue(fdfReq, out fdfRequestInfo))
                {
                    isNewSubscription = true;
                    fdfRequestInfo = new RTRequestsInfo(fdfReq);
                    _liveRequests.Add(fdfReq, fdfRequestInfo);
                }

                fdfRequestInfo.AddRequest(requestInfo);
                appTag = requestInfo.RequestId;
            }

            // Only the first request for a key subscribes on the feed, outside the lock; the
            // outcome of that call is ignored and true is returned.
            if (isNewSubscription)
            {
                bool result1;
                _fdf.Request(fdfReq, out result1);
            }

            return true;
        }

        /// <summary>
        /// Finds the subscription holding the tag, removes that one app request and cancels the
        /// feed subscription outside the lock only when its last app request is gone; unknown tags
        /// return false.
        /// </summary>
        public bool CancelRequest(int appSideTag)
        {
            FdfRequest fdfRequest = null;

            bool removedFdfRequestInfo = false;
            bool removed = false;

            lock (_requestsLock)
            {
                foreach (var request in _liveRequests)
                {
                    fdfRequest = request.Key;
                    var fdfRequestInfo = request.Value;

                    if (fdfRequestInfo.RemoveRequest(appSideTag))
                    {
                        if (fdfRequestInfo.Reference <= 0)
                        {
                            removedFdfRequestInfo = true;
                            // The entry is removed during enumeration, but the loop breaks right
                            // away, so the enumerator is not advanced again.
                            _liveRequests.Remove(fdfRequest);
                        }
                        removed = true;
                        break;
                    }
                }
            }

            if (removedFdfRequestInfo && fdfRequest != null)
            {
                _fdf.Cancel(fdfRequest);
            }

            return removed;
        }

        /// <summary>
        /// Sums the app request counts of both the snapshot and the streaming key for the
        /// identifier.
        /// </summary>
        public int GetRequestCountForIdentifier(string id)
        {
            Contract.Requires(id != null, "id != null");

            var fdfRequests = new[]
            {
                new FdfRequest(id, true),
                new FdfRequest(id, false)
            };

            int count = 0;
            lock (_requestsLock)
            {
                foreach (var request in fdfRequests)
                {
                    RTRequestsInfo rtInfo;
                    if (_liveRequests.TryGetValue(request, out rtInfo))
                    {
                        count += rtInfo.Reference;
                    }
                }
            }
            return count;
        }

        /// <summary>
        /// The continuation records the marker returned by the feed flush and returns the shared
        /// completion task, which a later tick completes once no results are pending and the last
        /// received message is that marker.
        /// </summary>
        public Task FlushMessages()
        {
            Contract.Ensures(Contract.Result<Task>() != null);
            return _fdf.FlushMessages().Then(lastFlushedMessage =>
            {
                lock (this._flushLock)
                {
                    if (this._flushMessages == null)
                    {
                        this._flushMessages = new TaskCompletionSource<bool>();
                    }
                    this._lastFlushedMessage = lastFlushedMessage;

                    return this._flushMessages.Task;
                }
            });
        }

        private void InitializeTimerThread()
        {
            // Runs the dispatcher and a 250 ms DispatcherTimer on a dedicated thread. The
            // constructor blocks on _initSyncObject until the thread has set _isInitialized and
            // pulsed, so _dispatcher and _timer exist before the constructor returns.
            _timerThread = new Thread(() =>
            {
                lock (_initSyncObject)
                {
                    // These need to be created within timerThread
                    _dispatcher = System.Windows.Threading.Dispatcher.CurrentDispatcher;
                    _isInitialized = true;
                    // 1000 / 4 gives 250 ms; the timer is bound to this thread's dispatcher, so
                    // every tick runs here.
                    _timer = new DispatcherTimer(TimeSpan.FromMilliseconds(1000 / 4), DispatcherPriority.Normal, _timer_Tick, _dispatcher);
                    Monitor.Pulse(_initSyncObject);
                }
                // Dispatcher.Run blocks until InvokeShutdown is called from Dispose, which keeps
                // the timer firing on this thread; Dispose then joins the thread. The thread is a
                // background one, so a fetcher that is never disposed does not keep the process
                // alive.
                System.Windows.Threading.Dispatcher.Run();
            })
            {Name = "ICS Real Time Timer Thread", IsBackground = true};
            _timerThread.Start();

            lock (_initSyncObject)
            {
                // The thread may pulse before the constructor reaches Wait, so the flag is checked
                // first instead of always waiting.
                if (!_isInitialized)
                {
                    Monitor.Wait(_initSyncObject);
                }

                if (!_isInitialized)
                {
                    throw new InvalidOperationException("Race condition in constructor, object improperly initialized");
                }
            }
        }

        /// <summary>
        /// Pairs are gathered under _requestsLock and the callbacks run after it is released, so
        /// callers and the feed handler are not blocked while callbacks run.
        /// </summary>
        private void _timer_Tick(object sender, EventArgs e)
        {
            var hadUpdate = false;

            var onTickCompleteCapture = new Action(() =>
            {
                if (hadUpdate)
                {
                    RaiseOneTimerTickCompleted();
                }
            });

            // Callbacks call this to report that their result was an update, which decides whether
            // OneTimerTickCompleted is raised.
            var onResult = new Action(() => hadUpdate = true);

            var allRequestsData = new List<Tuple<RTResult, Action<RTResult, Action>>>();

            lock (_requestsLock)
            {
                // Finished snapshots are drained before live requests and cleared, so their
                // results are delivered only once.
                foreach (var canceledRequest in this._canceledRequests)
                {
                    allRequestsData.AddRange(canceledRequest.GetResultDataAndCallBackTuple());
                }
                _canceledRequests.Clear();

                foreach (var fdfRequestInfo in _liveRequests.Values)
                {
                    allRequestsData.AddRange(fdfRequestInfo.GetResultDataAndCallBackTuple());
                }
            }

            foreach (var tuple in allRequestsData)
            {
                tuple.Item2(tuple.Item1, onResult);
            }

            onTickCompleteCapture();

            // When live requests exist, we need to check if FDF is done delivering all
            // messages of matching tag. In that case, we'll set the flush task.
            lock (this._flushLock)
            {
                if (this._flushMessages != null)
                {
                    // Ensure that the lock scope is small and there are no external
                    // invocations within the lock.
                    bool hasAnyLiveRequestResultsToPush;
                    // Lock order is _flushLock then _requestsLock; OnFdfMessage releases
                    // _requestsLock before fdf_OnMessage takes _flushLock, so the two are never
                    // held in the opposite order.
                    lock (_requestsLock)
                    {
                        hasAnyLiveRequestResultsToPush =
                            _liveRequests.Any(x => x.Value.ContainsResultsNeedToPushBack()) ||
                            _canceledRequests.Any(x => x.ContainsResultsNeedToPushBack());
                    }

                    // For example, if a message arrived after the flush marker, the two differ and
                    // completion waits for a later tick.
                    bool hasUnflushedMessages = this._lastFdfMessage != this._lastFlushedMessage;

                    if (hasAnyLiveRequestResultsToPush || hasUnflushedMessages)
                    {
                        return;
                    }

                    this._flushMessages.TrySetResult(true);
                    this._flushMessages = null;
                    this._lastFdfMessage = null;
                }
            }
        }

        /// <summary>
        /// _lastFdfMessage is updated only after the message's results are stored, so a flush check
        /// that sees the message also sees its results.
        /// </summary>
        private void fdf_OnMessage(FdfRequest req, IRT_Message msg)
        {
            OnFdfMessage(req, msg);

            lock (_flushLock)
            {
                _lastFdfMessage = msg;
            }
        }

        /// <summary>
        /// Messages for keys no longer in _liveRequests are ignored. Error, stale or empty messages
        /// yield error results only when initial or closed, and these are delivered at once on the
        /// calling thread; good messages are stored for the timer. Any message for a snapshot key
        /// finishes it: the key moves to _canceledRequests and its feed subscription is cancelled
        /// after the lock is released.
        /// </summary>
        private void OnFdfMessage(FdfRequest req, IRT_Message msg)
        {
            bool finishedSnapshotRequest = false;

            var resultsInfo = new List<Tuple<RTResult, Action<RTResult, Action>>>();

            lock (_requestsLock)
            {
                RTRequestsInfo rtrInfo;
                if (!_liveRequests.TryGetValue(req, out rtrInfo))
                {
                    return;
                }

                if (msg.error || msg.stale || msg.empty)
                {
                    if (msg.initial || msg.closed)
                    {
                        resultsInfo.AddRange(rtrInfo.GetInitialErrorResults());
                    }
                }
                else
                {
                    // During market hours a closed message on a streaming subscription is dropped
                    // without changing stored data.
                    if (!req.IsSnapshot && !_isOffHour && msg.closed)
                    {
                        return;
                    }

                    var dataService = new RealTimeMessageAdapter(msg);
                    rtrInfo.SetMessage(dataService, _isOffHour);
                }

                if (rtrInfo.RequestInfo.IsSnapshot)
                {
                    finishedSnapshotRequest = true;
                    _canceledRequests.Add(rtrInfo);
                    _liveRequests.Remove(req);
                }
            }

            foreach (var info in resultsInfo)
            {
                // A no-op update action, so these error deliveries never raise
                // OneTimerTickCompleted.
                info.Item2(info.Item1, () => { });
            }

            if (finishedSnapshotRequest)
            {
                _fdf.Cancel(req);
            }
        }

        private bool IsConnected { get { return _fdf.IsConnected(); } }

        private void HandleEventsHooks(bool unhookEvents)
        {
            // Removal works with a new delegate instance because delegates compare equal when
            // their target and method match.
            var onMessage = new OnRequestMessageEventHandler(fdf_OnMessage);

            if (unhookEvents)
            {
                _fdf.OnMessage -= onMessage;
            }
            else
            {
                _fdf.OnMessage += onMessage;
            }
        }

        private void RaiseOneTimerTickCompleted()
        {
            var handler = OneTimerTickCompleted;

            if (handler != null)
            {
                handler(this, new OneTimerTickCompletedEventArgs());
            }
        }

        /// <summary>
        /// Checks run in this order: disabled or disposed, then field map loading, then an existing
        /// connection; a workstation connection is opened only when none exists.
        /// </summary>
        private bool SetupConnection()
        {
            if (Disabled || IsDisposed)
            {
                return false;
            }
            if (!_fdf.LoadFieldMap())
            {
                return false;
            }

            // Since we are using SetUpdateToFs, there's no need to connect for every request added.
            if (IsConnected)
            {
                return true;
            }

            return _fdf.WorkstationConnection();
        }

        // Just like destroying all the requests.
        private void Disconnect()
        {
            IEnumerable<FdfRequest> fdfRequests;
            lock (_requestsLock)
            {
                fdfRequests = _liveRequests.Keys.ToList();
                _liveRequests.Clear();
                _numberOfRequests = 0;
            }

            foreach (var request in fdfRequests)
            {
                _fdf.Cancel(request);
            }

            if (IsConnected)
            {
                _fdf.Disconnect(false);
            }
        }

        private bool IsDisposed { get; set; }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// The order matters: subscriptions are cancelled and the handler unhooked before the
        /// wrapper is disposed, and Join waits for any running tick to finish after the dispatcher
        /// shuts down; later calls return at once.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (IsDisposed)
            {
                return;
            }

            if (disposing)
            {
                Disconnect();
                HandleEventsHooks(true);
                _fdf.Dispose();
                _dispatcher.InvokeShutdown();
                _timerThread.Join();
            }

            IsDisposed = true;
        }

        ~RTDataFetcher()
        {
            if (IsDisposed)
            {
                return;
            }
            // Only marks the instance disposed; the thread, wrapper and subscriptions are left
            // alone.
            Dispose(false); // No managed resources.
        }

        /// <summary>
        /// These pass-throughs go straight to the wrapper without checking Disabled, IsDisposed or
        /// the connection.
        /// </summary>
        public void TickObserverOpened()
        {
            _fdf.OpenTickObserver();
        }

        public void TickObserverClosed()
        {
            _fdf.CloseTickObserver();
        }

        public void SetDefaultUpdateToFS(bool fs)
        {
            _fdf.SetDefaultUpdateToFs(fs);
        }

        public void SetSubscriptionLimit(int limit)
        {
            _fdf.SetSubscriptionLimit(limit);
        }
    }
}
