/*
 * A do-nothing ILogInfoManager. Each timing method just invokes the supplied delegate and returns
 * its value or task unchanged, without measuring time or building a log entry. The entry methods
 * only state preconditions and keep nothing. The event accessors store no handler, so
 * OnDoneLogging never fires. Callers can use this type in place of a recording manager without
 * changing their call sites.
 */
using log4net;
using System;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace BelreVo.Platform.Application.ICS.Core.Logging
{
   /// <summary>
   /// Passthrough log manager, used when ICS logging is disabled.
   /// </summary>
   public sealed class PassthroughLogManager : ILogInfoManager
   {
      /// <summary>
      /// A static logger shared by all instances, used here only to warn about event subscription
      /// attempts.
      /// </summary>
      private static readonly ILog Log = LogManager.GetLogger(typeof(PassthroughLogManager));

      public PassthroughLogManager(string loggingKey)
      {
         // The key is stored as given. The constructor has no contract on it, so null is accepted
         // here.
         LoggingKey = loggingKey;
      }

      public string LoggingKey { get; private set; }

      #region Public methods

      /// <summary>
      /// Custom add/remove accessors with no backing delegate field. A handler is dropped after a
      /// warning is logged, so subscribers are never called and unsubscribing has no effect.
      /// </summary>
      public event EventHandler<DoneLoggingEventArgs> OnDoneLogging
      {
         add
         {
            Log.Warn("Tried to subscribe to PassthroughLogManager's OnDoneLogging event.");
         }

         remove
         {
            Log.Warn("Tried to unsubscribe from PassthroughLogManager's OnDoneLogging event.");
         }
      }
      /// <summary>
      /// Nothing is buffered, so there is nothing to flush.
      /// </summary>
      public void FlushLoggingContents()
      {
         // Intentional blank
      }

      #endregion

      #region TimeTaskAndFlush

      public Task TimeTaskAndFlush(string loggingKey, Func<Task> getTaskFunc)
      {
         // Contract.Requires checks take effect only when the Code Contracts rewriter processes
         // the build. Otherwise nothing checks these arguments at run time.
         System.Diagnostics.Contracts.Contract.Requires(getTaskFunc != null);
         System.Diagnostics.Contracts.Contract.Requires(!string.IsNullOrWhiteSpace(loggingKey));
         System.Diagnostics.Contracts.Contract.Requires(getTaskFunc != null);
         // The caller receives exactly the task the delegate produced. An exception thrown while
         // creating the task propagates right away, while a fault inside the task shows only when
         // the caller awaits it. No time is recorded and nothing is flushed.
         return getTaskFunc();
      }

      public Task TimeTaskAndFlush<TLog>(string loggingKey, Func<Task> getTaskFunc, Func<TLog> getLogObjectFunc)
      {
         System.Diagnostics.Contracts.Contract.Requires(getTaskFunc != null);
         System.Diagnostics.Contracts.Contract.Requires(!string.IsNullOrWhiteSpace(loggingKey));
         System.Diagnostics.Contracts.Contract.Requires(getTaskFunc != null);
         System.Diagnostics.Contracts.Contract.Requires(getLogObjectFunc != null);
         // getLogObjectFunc is never invoked, so any cost or side effect it carries does not
         // happen.
         return getTaskFunc();
      }

      public Task<T> TimeTaskAndFlush<T>(string loggingKey, Func<Task<T>> getTaskFunc)
      {
         System.Diagnostics.Contracts.Contract.Requires(getTaskFunc != null);
         System.Diagnostics.Contracts.Contract.Requires(!string.IsNullOrWhiteSpace(loggingKey));
         System.Diagnostics.Contracts.Contract.Requires(getTaskFunc != null);
         // Awaiting the result yields the same T that the delegate's task produces.
         return getTaskFunc();
      }

      public Task<T> TimeTaskAndFlush<T, TLog>(string loggingKey, Func<Task<T>> getTaskFunc, Func<TLog> getLogObjectFunc)
      {
         System.Diagnostics.Contracts.Contract.Requires(getTaskFunc != null);
         System.Diagnostics.Contracts.Contract.Requires(!string.IsNullOrWhiteSpace(loggingKey));
         System.Diagnostics.Contracts.Contract.Requires(getTaskFunc != null);
         System.Diagnostics.Contracts.Contract.Requires(getLogObjectFunc != null);
         return getTaskFunc();
      }

      #endregion TimeTaskAndFlush

      #region TimeTask

      public Task TimeTask(string loggingKey, Func<Task> getTaskFunc)
      {
         System.Diagnostics.Contracts.Contract.Requires(getTaskFunc != null);
         System.Diagnostics.Contracts.Contract.Requires(!string.IsNullOrWhiteSpace(loggingKey));
         System.Diagnostics.Contracts.Contract.Requires(getTaskFunc != null);
         // No stopwatch is started, so this behaves exactly like the matching TimeTaskAndFlush
         // overload.
         return getTaskFunc();
      }

      public Task TimeTask<TLog>(string loggingKey, Func<Task> getTaskFunc, Func<TLog> getLogObjectFunc)
      {
         System.Diagnostics.Contracts.Contract.Requires(getTaskFunc != null);
         System.Diagnostics.Contracts.Contract.Requires(!string.IsNullOrWhiteSpace(loggingKey));
         System.Diagnostics.Contracts.Contract.Requires(getTaskFunc != null);
         System.Diagnostics.Contracts.Contract.Requires(getLogObjectFunc != null);
         // As in the other TLog overloads, the log-object factory is ignored.
         return getTaskFunc();
      }

      public Task<T> TimeTask<T>(string loggingKey, Func<Task<T>> getTaskFunc)
      {
         System.Diagnostics.Contracts.Contract.Requires(getTaskFunc != null);
         System.Diagnostics.Contracts.Contract.Requires(!string.IsNullOrWhiteSpace(loggingKey));
         System.Diagnostics.Contracts.Contract.Requires(getTaskFunc != null);
         return getTaskFunc();
      }

      public Task<T> TimeTask<T, TLog>(string loggingKey, Func<Task<T>> getTaskFunc, Func<TLog> getLogObjectFunc)
      {
         System.Diagnostics.Contracts.Contract.Requires(getTaskFunc != null);
         System.Diagnostics.Contracts.Contract.Requires(!string.IsNullOrWhiteSpace(loggingKey));
         System.Diagnostics.Contracts.Contract.Requires(getTaskFunc != null);
         System.Diagnostics.Contracts.Contract.Requires(getLogObjectFunc != null);
         return getTaskFunc();
      }

      #endregion TimeTask

      #region TimeAction

      public void TimeAction(string loggingKey, Action action)
      {
         System.Diagnostics.Contracts.Contract.Requires(action != null);
         System.Diagnostics.Contracts.Contract.Requires(!string.IsNullOrWhiteSpace(loggingKey));
         System.Diagnostics.Contracts.Contract.Requires(action != null);
         // The action runs synchronously on the caller's thread, and any exception it throws
         // reaches the caller.
         action();
      }

      public void TimeAction<TLog>(string loggingKey, Action action, Func<TLog> getLogObjectFunc)
      {
         System.Diagnostics.Contracts.Contract.Requires(action != null);
         System.Diagnostics.Contracts.Contract.Requires(!string.IsNullOrWhiteSpace(loggingKey));
         System.Diagnostics.Contracts.Contract.Requires(action != null);
         System.Diagnostics.Contracts.Contract.Requires(getLogObjectFunc != null);
         // The action runs, but no log object is created.
         action();
      }

      #endregion TimeAction

      #region TimeFunc

      public T TimeFunc<T>(string loggingKey, Func<T> func)
      {
         System.Diagnostics.Contracts.Contract.Requires(func != null);
         System.Diagnostics.Contracts.Contract.Requires(!string.IsNullOrWhiteSpace(loggingKey));
         System.Diagnostics.Contracts.Contract.Requires(func != null);
         // The value func returns is handed back directly.
         return func();
      }

      public T TimeFunc<T, TLog>(string loggingKey, Func<T> func, Func<TLog> getLogObjectFunc)
      {
         System.Diagnostics.Contracts.Contract.Requires(func != null);
         System.Diagnostics.Contracts.Contract.Requires(!string.IsNullOrWhiteSpace(loggingKey));
         System.Diagnostics.Contracts.Contract.Requires(func != null);
         System.Diagnostics.Contracts.Contract.Requires(getLogObjectFunc != null);
         // Only func is invoked; getLogObjectFunc is not called.
         return func();
      }

      #endregion TimeFunc

      #region Other methods

      public void AddTimeEntry(string timeLoggingKey, long elapsedMillisecond)
      {
         // The elapsed time is discarded, so any value is accepted, including a negative one.
         System.Diagnostics.Contracts.Contract.Requires(!string.IsNullOrWhiteSpace(timeLoggingKey));
      }

      public void AddEntry(string loggingKey, object logValue)
      {
         // logValue is discarded and may be null.
         System.Diagnostics.Contracts.Contract.Requires(!string.IsNullOrWhiteSpace(loggingKey));
      }

      public void AddEntries(IDictionary<string, object> loggingObjects)
      {
         // The dictionary is never enumerated. Only the reference itself is constrained.
         System.Diagnostics.Contracts.Contract.Requires(loggingObjects != null);
      }

      public void AddCompositeEntry<TLog>(string key, TLog logEntry, long milliseconds)
      {
         // Both logEntry and milliseconds are dropped.
         System.Diagnostics.Contracts.Contract.Requires(!string.IsNullOrWhiteSpace(key));
      }

      public IDisposable GetDisposableTimer(string loggingKey)
      {
         System.Diagnostics.Contracts.Contract.Requires(!string.IsNullOrWhiteSpace(loggingKey));
         // Each call creates a new handle around an empty lambda, so disposing it records no
         // duration.
         return new DisposableHandle(() => { });
      }
      #endregion
   }
}
