/*
 * Gathers market data for a DataRequestGroup. DataFetcher builds a cached FQL fetcher, a real-time
 * fetcher, a time-and-sales fetcher, a ticker metadata fetcher and an intraday fetcher, and sends
 * the FQL and intraday parts of each group to the matching fetcher. One cancellation token is
 * shared with the intraday fetcher and cancelled in Dispose; a run that starts after that, or is
 * waiting when it happens, fills its requests with NA instead. Optional aggregators collect
 * started tasks and time-and-sales responses while they are registered. FetcherTaskExtension
 * starts and continues tasks so that exceptions are passed to CrashOnNewThread.
 */
using System;
using System.Diagnostics.Contracts;
using System.Threading;
using System.Threading.Tasks;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.Intraday;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.TickerMetadata;

namespace BelreVo.Platform.Application.ICS.ICS_Data_Fetcher
{
    public sealed class DataFetcher : System.IDisposable
    {
        private readonly FqlFetcherWithCacheAndAggregator _fqlFetcher;
        private readonly IRTDataFetcher _realtimeFetcher;
        private readonly ITimeSalesFetcher _timeSalesFetcher;
        private readonly IntradayFetcher _intradayFetcher;
        /// <summary>
        /// Cancelled only in Dispose. Its token goes to the intraday fetcher and to the synchronous
        /// FQL run, so one cancel reaches both.
        /// </summary>
        private readonly CancellationTokenSource _cancellationTokenSource;
        private readonly CancellationToken _cancellationToken;
        /// <summary>
        /// Serializes Execute, ExecuteAsync and Dispose. Execute holds it for its whole run, so
        /// Dispose cannot dispose the fetchers while a synchronous execution is still using them.
        /// </summary>
        private readonly object _cancelationTokenSourceLock = new object();
        private readonly TickerMetadataFetcher _tickerMetadataFetcher;
        /// <summary>
        /// Null unless a session aggregator is registered; each use goes through ?. so a null field
        /// simply skips the hand-off.
        /// </summary>
        private ExecutionSessionTasksAggregator _executionSessionTasksAggregator;
        private TimeSalesExecuteAggregator _timeSalesExecuteAggregator;

        private bool IsDisposed { get; set; }

        /// <summary>
        /// The order matters: the token exists before the intraday fetcher receives it, and the FQL
        /// and real-time fetchers exist before the metadata and intraday fetchers that take them.
        /// Each generator is called exactly once.
        /// </summary>
        public DataFetcher(TimeSpan defaultCacheTime, CacheMode inCacheMode, Func<IHistoricalFetcher> historicalFetcherGenerator,
                            Func<IRTDataFetcher> realtimeFetcherGenerator,
                            Func<ITimeSalesFetcher> timeSalesFetcherGenerator,
                            string fidMapLocation, Fetcher_Delegates.QueueActionDelegate queueAction, Action onUpdateComplete)
        {
            _cancellationTokenSource = new CancellationTokenSource();
            _cancellationToken = _cancellationTokenSource.Token;

            _fqlFetcher = InitializeFqlFetcher(historicalFetcherGenerator, defaultCacheTime, inCacheMode);

            _realtimeFetcher = realtimeFetcherGenerator();

            _timeSalesFetcher = timeSalesFetcherGenerator();

            _tickerMetadataFetcher = new TickerMetadataFetcher(_realtimeFetcher, _fqlFetcher);

            _intradayFetcher = new IntradayFetcher (_realtimeFetcher,
                                                    _timeSalesFetcher,
                                                     _fqlFetcher,
                                                     fidMapLocation,
                                                     queueAction,
                                                     onUpdateComplete,
                                                     _cancellationTokenSource.Token);
        }

        /// <summary>
        /// The cache max life always comes from defaultCacheTime. The size is read only from the
        /// user-level ICS_MAX_CACHE_SIZE variable, not the process one, and is applied only if it
        /// parses as an Int32. For example, an unset variable or a value of "abc" leaves the
        /// fetcher's own default size in place.
        /// </summary>
        private FqlFetcherWithCacheAndAggregator InitializeFqlFetcher (Func<IHistoricalFetcher> historicalFetcherGenerator, TimeSpan defaultCacheTime, CacheMode inCacheMode)
        {
            var fqlFetcher = new FqlFetcherWithCacheAndAggregator (historicalFetcherGenerator);
            fqlFetcher.SetCacheMaxLife(defaultCacheTime);

            int parsedMaxCacheSize;
            if (Int32.TryParse(Environment.GetEnvironmentVariable(DataCache.MAX_SIZE_ENV_VAR,
                                                                  EnvironmentVariableTarget.User),
                                out parsedMaxCacheSize))
            {
                fqlFetcher.SetCacheMaxSize(parsedMaxCacheSize);
            }

            fqlFetcher.SetCacheMode(inCacheMode);
            return fqlFetcher;
        }

        public void OpenRealTimeTickObserver()
        {
            _realtimeFetcher.TickObserverOpened();
        }

        public void CloseRealTimeTickObserver()
        {
            _realtimeFetcher.TickObserverClosed();
        }

        #region Fql

        public void SetCacheMaxLife(TimeSpan maxLife)
        {
            _fqlFetcher.SetCacheMaxLife(maxLife);
        }

        public void SetCacheMaxSize(int maxSize)
        {
            _fqlFetcher.SetCacheMaxSize(maxSize);
        }

        public void SetCacheMode(CacheMode mode)
        {
            _fqlFetcher.SetCacheMode(mode);
        }

        public void ClearCache()
        {
            _fqlFetcher.ClearCache();
        }

        public CacheMode GetCacheMode()
        {
            return _fqlFetcher.GetCacheMode();
        }

        #region Real Time

        public void SetDefaultUpdateToFS(bool fs)
        {
            _realtimeFetcher.SetDefaultUpdateToFS(fs);
        }

        public void SetSubscriptionLimit(int limit)
        {
            _realtimeFetcher.SetSubscriptionLimit(limit);
        }

        /// <summary>
        /// Only real-time requests that need no time-and-sales data are accepted. The request gets
        /// its own group, and the returned task is not awaited here; it is only handed to a
        /// registered session aggregator.
        /// </summary>
        public void AddRealTimeRequest(IntradayRequest request)
        {
            Contract.Assert(request.NeedsRealTimeRequest);
            Contract.Assert(!request.NeedsTimeSalesRequest);

            var group = new IntradayGroup();
            group.AddRequest(request);
            var addTask = _intradayFetcher.ExecuteAsync(group);

            _executionSessionTasksAggregator?.AddTask(addTask);
        }


        #endregion

        public void SetFqlExecuteSessionAggregator(FqlExecuteSessionAggregator aggregator)
        {
            _fqlFetcher.SetFqlExecuteSessionAggregator(aggregator);
        }

        public void ClearFqlExecuteSessionAggregator()
        {
            _fqlFetcher.ClearFqlExecuteSessionAggregator();
        }

        public void SetExecutionSessionTasksAggregator(ExecutionSessionTasksAggregator aggregator)
        {
            _executionSessionTasksAggregator = aggregator;
        }

        public void ClearExecutionSessionTasksAggregator()
        {
            SetExecutionSessionTasksAggregator(null);
        }

        public void SetTimeSalesExecuteAggregator(TimeSalesExecuteAggregator tsAggregator)
        {
            _timeSalesExecuteAggregator = tsAggregator;
        }

        public void ClearTimeSalesLastRequest()
        {
            SetTimeSalesExecuteAggregator(null);
        }

        private bool HasBeenCancelled => _cancellationToken.IsCancellationRequested;

        //NA here because exiting should happen immediately
        private void PopulateRequestsWithNA(DataRequestGroup requestGroup)
        {
            // NA is used so that a cancelled caller returns at once with filled requests instead
            // of waiting on a fetch.
            Contract.Requires(requestGroup != null);
            FqlFetcher.PopulateRequestsWithNA(requestGroup.FqlGroup);
            IntradayFetcher.PopulateRequestsWithNA(requestGroup.IntradayGroup);
        }

        /// <summary>
        /// Runs the FQL part on the calling thread with the shared token, then starts intraday and
        /// blocks until it ends. The whole run holds the lock, so concurrent Execute calls run one
        /// at a time.
        /// </summary>
        public void Execute(DataRequestGroup fqlRequests)
        {
            lock (_cancelationTokenSourceLock)
            {
                if (HasBeenCancelled)
                {
                    PopulateRequestsWithNA (fqlRequests);
                    return;
                }

                _fqlFetcher.Execute (fqlRequests.FqlGroup, _cancellationToken);
                var task = _intradayFetcher.ExecuteAsync (fqlRequests.IntradayGroup);

                try
                {
                    // The wait observes the token, so disposal ends the wait instead of blocking
                    // until intraday completes. The intraday task ends on the same token too, so
                    // the token is checked again after a wait that returned.
                    task.Wait(_cancellationToken);
                    _cancellationToken.ThrowIfCancellationRequested();
                }
                catch (OperationCanceledException)
                {
                    PopulateRequestsWithNA (fqlRequests);
                    return;
                }

                // Reached only when intraday finished without cancellation, so the aggregator
                // never receives responses from a cancelled run.
                _timeSalesExecuteAggregator?.AddRequestsResponses(fqlRequests.IntradayGroup.ServiceRequestResponse);
            }
        }

        /// <summary>
        /// Unlike Execute, the FQL part runs on another task with default(CancellationToken), which
        /// can never be cancelled, so disposal does not stop it. The lock covers only starting the
        /// tasks, not their completion.
        /// </summary>
        public Task ExecuteAsync(DataRequestGroup requestGroup)
        {
            lock (_cancelationTokenSourceLock)
            {
                if (HasBeenCancelled)
                {
                    PopulateRequestsWithNA(requestGroup);
                    return Core.Tasks.NoOp;
                }

                var fqlTask = FetcherTaskExtension.Run(() => _fqlFetcher.Execute(requestGroup.FqlGroup, default(CancellationToken)));
                // The aggregator field is read when the continuation runs, not when the task
                // starts. If the aggregator is cleared in between, nothing is added.
                Task intradayTask = _intradayFetcher.ExecuteAsync(requestGroup.IntradayGroup).FetcherContinueWith(
                                                                                                                   t =>
                {
                    _timeSalesExecuteAggregator?.AddRequestsResponses (requestGroup.IntradayGroup.ServiceRequestResponse);
                });

                // The combined task is registered with the session aggregator before it is
                // returned, so the aggregator can track it even if the caller drops it.
                var task = Core.Tasks.WhenAll(fqlTask, intradayTask);
                _executionSessionTasksAggregator?.AddTask(task);
                return task;
            }
        }

        public void SetCalendar(String calendar)
        {
            _fqlFetcher.SetCalendar(calendar);
        }

        public void SetIsOffHour(bool offhour)
        {
            _timeSalesFetcher.SetIsOffHour(offhour);
            _realtimeFetcher.SetIsOffHour(offhour);
        }

        public Task FlushRealTimeMessages()
        {
            return _realtimeFetcher.FlushMessages();
        }

        #endregion Fql

        #region IDisposable

        /// <summary>
        /// Runs only if Dispose was never called, because Dispose suppresses finalization.
        /// </summary>
        ~DataFetcher()
        {
            Dispose();
        }

        /// <summary>
        /// The IsDisposed check happens outside the lock, so only a call made after a finished
        /// Dispose returns early.
        /// </summary>
        public void Dispose()
        {
            if (IsDisposed)
            {
                return;
            }

            // Cancellation comes first, before the lock that a waiting Execute holds, so that waits
            // and NA fill-ins trigger before the fetchers are disposed.
            _cancellationTokenSource.Cancel(true);
            // Taken after Cancel, so it waits for any Execute in progress. That Execute sees the
            // cancelled token, fills NA and releases the lock before the fetchers are disposed.
            lock (_cancelationTokenSourceLock)
            {
                _intradayFetcher?.Dispose();

                (_realtimeFetcher as System.IDisposable)?.Dispose();

                _cancellationTokenSource.Dispose();
                GC.SuppressFinalize(this);

                IsDisposed = true;
            }
        }

        #endregion IDisposable
    }

    /// <summary>
    /// Collects the tasks that a DataFetcher starts in ExecuteAsync and AddRealTimeRequest while
    /// this instance is registered. Disposing it disposes a handle built from the fetcher's clear
    /// method.
    /// </summary>
    public class ExecutionSessionTasksAggregator : System.IDisposable
    {
        private readonly System.IDisposable _disposableHandle;
        private readonly System.Collections.Generic.IList<Task> _tasks;

        public System.Collections.Generic.IEnumerable<Task> Tasks => _tasks;

        private ExecutionSessionTasksAggregator(System.IDisposable disposableHandle)
        {
            Contract.Requires(disposableHandle != null);
            _disposableHandle = disposableHandle;
            _tasks = new System.Collections.Generic.List<Task>();
        }


        /// <summary>
        /// The only way to create an instance. It replaces any aggregator already registered on the
        /// fetcher, and the returned instance should be disposed to unregister.
        /// </summary>
        public static ExecutionSessionTasksAggregator AggregateSessions(DataFetcher dataFetcher)
        {
            Contract.Requires(dataFetcher != null);

            var instance = new ExecutionSessionTasksAggregator(new DisposableHandle(dataFetcher.ClearExecutionSessionTasksAggregator));
            dataFetcher.SetExecutionSessionTasksAggregator(instance);
            return instance;
        }

        /// <summary>
        /// Tasks are appended to a plain List in the order they were registered.
        /// </summary>
        public void AddTask(Task t)
        {
            Contract.Requires(t != null);
            _tasks.Add(t);
        }

        public void Dispose()
        {
            _disposableHandle.Dispose();
        }

    }


    static class FetcherTaskExtension
    {
        /// <summary>
        /// The continuation runs whether the antecedent succeeded, faulted or was cancelled,
        /// because no continuation options filter it and CancellationToken.None is used. It runs
        /// synchronously where possible. An exception from continued goes to CrashOnNewThread, so
        /// the returned task does not carry it.
        /// </summary>
        public static Task FetcherContinueWith(this Task t, Action<Task> continued)
        {
            Contract.Requires(t != null);
            Contract.Requires(continued != null);

            var task = t.ContinueWith(task =>
                                      {
                                          try
                                          {
                                              continued(task);
                                          }
                                          catch (Exception e)
                                          {
                                              e.CrashOnNewThread();
                                          }
                                      }, CancellationToken.None, TaskContinuationOptions.ExecuteSynchronously, TaskScheduler.Default);
            return task;
        }

        /// <summary>
        /// An exception from action is caught inside the task and passed to CrashOnNewThread, so
        /// the returned task is not faulted by it.
        /// </summary>
        public static Task Run(Action action)
        {
            Contract.Requires(action != null);

            Task t = Core.Tasks.Run(() =>
                                    {
                                        try
                                        {
                                            action();
                                        }
                                        catch(Exception e)
                                        {
                                            e.CrashOnNewThread();
                                        }
                                    });
            return t;
        }

        /// <summary>
        /// NotOnRanToCompletion combined with NotOnCanceled leaves only the faulted case, so the
        /// continuation passes antecedent.Exception to CrashOnNewThread only on failure. The
        /// original task is returned, so callers still see its fault or cancellation.
        /// </summary>
        public static Task Run(this Action a, CancellationToken cancellationToken)
        {
            var t = Task.Factory.StartNew(a, cancellationToken, TaskCreationOptions.None, TaskScheduler.Default);
            t.ContinueWith(antecedent => antecedent.Exception.CrashOnNewThread(), cancellationToken, TaskContinuationOptions.NotOnRanToCompletion|TaskContinuationOptions.NotOnCanceled|TaskContinuationOptions.ExecuteSynchronously, TaskScheduler.Default);
            return t;
        }

        /// <summary>
        /// Same pattern as the Action overload, but the returned Task&lt;T&gt; carries the
        /// function's result when it succeeds.
        /// </summary>
        public static Task<T> Run<T>(Func<T> func, CancellationToken cancellationToken)
        {
            var t = Task.Factory.StartNew(func, cancellationToken, TaskCreationOptions.None, TaskScheduler.Default);
            t.ContinueWith(antecedent => antecedent.Exception.CrashOnNewThread(), cancellationToken, TaskContinuationOptions.NotOnRanToCompletion|TaskContinuationOptions.NotOnCanceled|TaskContinuationOptions.ExecuteSynchronously, TaskScheduler.Default);
            return t;
        }
    }
}
