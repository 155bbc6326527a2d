/*
 * Measures how long a synchronous action, a function, an asynchronous task or a disposable scope
 * takes, and turns the elapsed milliseconds into log entries through abstract members that a
 * subclass implements. Each public overload checks its arguments and passes them to one of four
 * private implementations. Each implementation starts a Stopwatch, runs the work, stops the clock
 * and hands the key, the time and an optional log-object factory to CompleteLoggingLocally. That
 * method picks the kind of entry and, for the Flush variants, calls the subclass's Flush
 * afterwards. Task timing goes through a TaskWrapper built from the coordinator, together with a
 * callback that adds a TaskFailed entry.
 */
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Core.Logging;
using BelreVo.Utilities.Atlas;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Diagnostics.Contracts;
using System.Threading.Tasks;

namespace BelreVo.Platform.Application.ICS.Model.Logging
{
    public abstract class BaseLogInfoManager : IBaseLogInfoManager
    {
        #region Private Fields

        private static readonly log4net.ILog Log = log4net.LogManager.GetLogger(typeof(BaseLogInfoManager));

        /// <summary>
        /// Built once from the coordinator and shared by every task timing this instance starts.
        /// </summary>
        private readonly TaskWrapper _taskWrapper;

        #endregion Private Fields

        #region Protected Constructors

        protected BaseLogInfoManager(ICoordinator coordinator)
        {
            Contract.Requires(coordinator != null);
            _taskWrapper = new TaskWrapper(coordinator);
        }

        #endregion Protected Constructors

        #region Public Methods

        /// <summary>
        /// The TimeTaskAndFlush overloads differ from TimeTask only by passing true for
        /// logOnCompletion. So Flush runs after the entry is added, and the flushing failure
        /// callback is chosen.
        /// </summary>
        public Task TimeTaskAndFlush(string loggingKey, Func<Task> getTaskFunc)
        {
            Contract.Requires(!string.IsNullOrWhiteSpace(loggingKey));
            Contract.Requires(getTaskFunc != null);
            // The object type argument only fills the TLog slot. The null factory makes
            // CompleteLoggingLocally record a time without a log object.
            return TimeTaskImpl<object>(loggingKey, getTaskFunc, null, true);
        }

        public Task TimeTaskAndFlush<TLog>(string loggingKey, Func<Task> getTaskFunc, Func<TLog> getLogObjectFunc)
        {
            Contract.Requires(!string.IsNullOrWhiteSpace(loggingKey));
            Contract.Requires(getTaskFunc != null);
            Contract.Requires(getLogObjectFunc != null);
            return TimeTaskImpl(loggingKey, getTaskFunc, getLogObjectFunc, true);
        }

        public Task<T> TimeTaskAndFlush<T>(string loggingKey, Func<Task<T>> getTaskFunc)
        {
            Contract.Requires(!string.IsNullOrWhiteSpace(loggingKey));
            Contract.Requires(getTaskFunc != null);
            return TimeTaskImpl<T, object>(loggingKey, getTaskFunc, null, true);
        }

        public Task<T> TimeTaskAndFlush<T, TLog>(string loggingKey, Func<Task<T>> getTaskFunc, Func<TLog> getLogObjectFunc)
        {
            Contract.Requires(!string.IsNullOrWhiteSpace(loggingKey));
            Contract.Requires(getTaskFunc != null);
            Contract.Requires(getLogObjectFunc != null);
            return TimeTaskImpl(loggingKey, getTaskFunc, getLogObjectFunc, true);
        }

        public Task TimeTask(string loggingKey, Func<Task> getTaskFunc)
        {
            Contract.Requires(!string.IsNullOrWhiteSpace(loggingKey));
            Contract.Requires(getTaskFunc != null);
            return TimeTaskImpl<object>(loggingKey, getTaskFunc, null);
        }

        public Task TimeTask<TLog>(string loggingKey, Func<Task> getTaskFunc, Func<TLog> getLogObjectFunc)
        {
            Contract.Requires(!string.IsNullOrWhiteSpace(loggingKey));
            Contract.Requires(getTaskFunc != null);
            Contract.Requires(getLogObjectFunc != null);
            return TimeTaskImpl(loggingKey, getTaskFunc, getLogObjectFunc);
        }

        public Task<T> TimeTask<T>(string loggingKey, Func<Task<T>> getTaskFunc)
        {
            Contract.Requires(!string.IsNullOrWhiteSpace(loggingKey));
            Contract.Requires(getTaskFunc != null);
            return TimeTaskImpl<T, object>(loggingKey, getTaskFunc, null);
        }

        public Task<T> TimeTask<T, TLog>(string loggingKey, Func<Task<T>> getTaskFunc, Func<TLog> getLogObjectFunc)
        {
            Contract.Requires(!string.IsNullOrWhiteSpace(loggingKey));
            Contract.Requires(getTaskFunc != null);
            Contract.Requires(getLogObjectFunc != null);
            return TimeTaskImpl(loggingKey, getTaskFunc, getLogObjectFunc);
        }

        private Task TimeTaskImpl<TLog>(string loggingKey, Func<Task> getTaskFunc, Func<TLog> getLogObjFunc, bool logOnCompletion = false)
        {
            // Each call gets its own Stopwatch, captured by both lambdas, so concurrent timings on
            // one manager never share an elapsed time.
            Stopwatch stopWatch = new Stopwatch();
            // The first lambda starts the clock and the third stops it and logs. The failure
            // callback is TaskFailedFlushAction when logOnCompletion is true, otherwise
            // TaskFailedAction. The (Action) cast is needed because a conditional between two
            // method groups has no type.
            return _taskWrapper.WrapTask(() => stopWatch.Start(),
                                         getTaskFunc,
                                         () =>
                                         {
                                             stopWatch.Stop();
                                             // Elapsed time is read only after Stop, so a task
                                             // that runs for 250 ms is logged as 250 under
                                             // loggingKey.
                                             CompleteLoggingLocally(loggingKey, stopWatch.ElapsedMilliseconds, getLogObjFunc, logOnCompletion);
                                         },
                                         true, logOnCompletion ? TaskFailedFlushAction : (Action)TaskFailedAction, false);
        }

        /// <summary>
        /// Same steps as the non-generic version, but the task yields a T, and the Task&lt;T&gt;
        /// from WrapTask is returned to the caller.
        /// </summary>
        private Task<T> TimeTaskImpl<T, TLog>(string loggingKey, Func<Task<T>> getTaskFunc, Func<TLog> getLogObjFunc, bool logOnCompletion = false)
        {
            Stopwatch stopWatch = new Stopwatch();
            return _taskWrapper.WrapTask(() => stopWatch.Start(),
                                         getTaskFunc,
                                         () =>
                                         {
                                             stopWatch.Stop();
                                             CompleteLoggingLocally(loggingKey, stopWatch.ElapsedMilliseconds, getLogObjFunc, logOnCompletion);
                                         },
                                         true, logOnCompletion ? TaskFailedFlushAction : (Action)TaskFailedAction, false);
        }

        /// <summary>
        /// Adds a TaskFailed entry with value true, then flushes so the failure reaches the loggers
        /// like the timings of the flushing overloads do.
        /// </summary>
        private void TaskFailedFlushAction()
        {
            AddEntry(LoggingConstants.TaskFailedString, true);
            Flush();
        }

        /// <summary>
        /// Same entry without a flush, used by the TimeTask overloads.
        /// </summary>
        private void TaskFailedAction()
        {
            AddEntry(LoggingConstants.TaskFailedString, true);
        }

        public void TimeAction(string loggingKey, Action action)
        {
            Contract.Requires(!string.IsNullOrWhiteSpace(loggingKey));
            Contract.Requires(action != null);
            TimeActionImpl<object>(loggingKey, action, null);
        }

        public void TimeAction<TLog>(string loggingKey, Action action, Func<TLog> getLogObjectFunc)
        {
            Contract.Requires(!string.IsNullOrWhiteSpace(loggingKey));
            Contract.Requires(action != null);
            Contract.Requires(getLogObjectFunc != null);
            TimeActionImpl(loggingKey, action, getLogObjectFunc);
        }

        /// <summary>
        /// If action throws, the exception propagates before Stop and nothing is logged for the
        /// key. Synchronous timings pass false, so they never flush.
        /// </summary>
        private void TimeActionImpl<TLog>(string loggingKey, Action action, Func<TLog> getLogObjectFunc)
        {
            var stopwatch = Stopwatch.StartNew();
            action();
            stopwatch.Stop();
            CompleteLoggingLocally(loggingKey, stopwatch.ElapsedMilliseconds, getLogObjectFunc, false);
        }

        public T TimeFunc<T>(string loggingKey, Func<T> func)
        {
            Contract.Requires(!string.IsNullOrWhiteSpace(loggingKey));
            Contract.Requires(func != null);
            return TimeFunctionImpl<T, object>(loggingKey, func, null);
        }

        public T TimeFunc<T, TLog>(string loggingKey, Func<T> func, Func<TLog> getLogObjectFunc)
        {
            Contract.Requires(!string.IsNullOrWhiteSpace(loggingKey));
            Contract.Requires(func != null);
            Contract.Requires(getLogObjectFunc != null);
            return TimeFunctionImpl(loggingKey, func, getLogObjectFunc);
        }

        /// <summary>
        /// Same shape as TimeActionImpl. The value from func is returned unchanged after the entry
        /// is added, and an exception from func skips logging.
        /// </summary>
        private T TimeFunctionImpl<T, TLog>(string loggingKey, Func<T> func, Func<TLog> getLogObjectFunc)
        {
            var stopwatch = Stopwatch.StartNew();
            var returnValue = func();
            stopwatch.Stop();
            CompleteLoggingLocally(loggingKey, stopwatch.ElapsedMilliseconds, getLogObjectFunc, false);
            return returnValue;
        }

        /// <summary>
        /// The returned timer's CaptureMeasurement adds a composite entry under loggingKey with no
        /// log object. When it runs is decided by the ScopedTimer base.
        /// </summary>
        public IDisposable GetDisposableTimer(string loggingKey)
        {
            Contract.Requires(!string.IsNullOrWhiteSpace(loggingKey));
            var timer = new AddCompositeEntryScopedTimer(loggingKey, this);

            return timer;
        }
        #endregion Public Methods

        #region Abstract Methods

        /// <summary>
        /// Entry sinks the subclass provides. The timing code calls AddTimeEntry and
        /// AddCompositeEntry, and the failure callbacks call AddEntry.
        /// </summary>
        public abstract void AddTimeEntry(string timeLoggingKey, long elapsedMilliseconds);

        public abstract void AddEntry(string loggingKey, object logValue);

        public abstract void AddEntries(IDictionary<string, object> loggingObjects);

        public abstract void AddCompositeEntry<TLog>(string key, TLog logEntry, long milliseconds);

        #endregion

        #region Private Methods

        /// <summary>
        /// Called after an entry when logOnCompletion is true, and from TaskFailedFlushAction.
        /// </summary>
        protected abstract void Flush();

        private void CompleteLoggingLocally<TLog>(string loggingKey, long elapsedMilliseconds, Func<TLog> getLogObjectFunc, bool logOnCompletion)
        {
            // Without a factory, the key decides the entry. The OverallTime key (string ==
            // compares content) gets a plain time entry. Any other non-blank key gets a composite
            // entry with a null object.
            if (getLogObjectFunc == null)
            {
                if (loggingKey == LoggingConstants.OverallTime)
                {
                    AddTimeEntry(loggingKey, elapsedMilliseconds);
                }
                else if (!string.IsNullOrWhiteSpace(loggingKey))
                {
                    AddCompositeEntry<object>(loggingKey, null, elapsedMilliseconds);
                }
                // explicitly else do nothing, since we do not want to add a completely empty section
            }
            else
            {
                // Exceptions from the factory are caught so the timing is not lost. If the factory
                // throws, the key and message are logged, then AddCompositeEntry(key, null, ms)
                // still runs.
                object logObject = null;
                try
                {
                    logObject = getLogObjectFunc();
                }
                catch (Exception e)
                {
                    Log.ErrorFormat("Caught exception when get log object for key:{0} \nException Message:{1}", loggingKey, e.Message);
                }
                AddCompositeEntry(loggingKey, logObject, elapsedMilliseconds);
            }
            // Flush comes after the entry, so the timing just recorded is part of what gets
            // flushed.
            if (logOnCompletion)
            {
                this.Flush();
            }
        }

        #endregion

        #region Private Classes

        private class AddCompositeEntryScopedTimer : ScopedTimer
        {
            private readonly string _loggingKey;
            private readonly IBaseLogInfoManager _logger;

            public AddCompositeEntryScopedTimer(string logKey, IBaseLogInfoManager logger)
            {
                _loggingKey = logKey;
                _logger = logger;
            }

            protected override void CaptureMeasurement()
            {
                // Timer comes from ScopedTimer. Unlike CompleteLoggingLocally, this never turns an
                // OverallTime key into a plain time entry; every key becomes a composite entry.
                _logger.AddCompositeEntry<object>(_loggingKey, null, Timer.ElapsedMilliseconds);
            }
        }
        #endregion
    }
}
