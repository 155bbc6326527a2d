/*
 * A do-nothing ILoggerCollectionManager. It keeps its own copy of the logger names it is given and
 * passes each timing call straight to the supplied delegate, returning its value or task
 * untouched. The entry methods constrain their arguments and then discard the values.
 * GetDisposableTimer returns a handle whose disposal does nothing. Unlike PassthroughLogManager,
 * it has no event and no flush method.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Threading.Tasks;

namespace BelreVo.Platform.Application.ICS.Core.Logging
{
   /// <summary>
   /// Passthrough logger collection manager, used when ICS logging is disabled.
   /// </summary>
   public sealed class PassthroughLoggerCollectionManager : ILoggerCollectionManager
   {
      public PassthroughLoggerCollectionManager(ISet<string> loggers)
      {
         // Copying into a new HashSet means later changes to the caller's set do not affect
         // LoggingKeys. This constructor uses the default string comparer, so a custom comparer on
         // the input set is not carried over. A null argument makes the HashSet constructor throw
         // ArgumentNullException.
         LoggingKeys = new HashSet<string>(loggers);
      }

      #region Public methods

      /// <summary>
      /// The setter is private and only the constructor assigns it. The returned set is still the
      /// live instance, so callers can add or remove names through it.
      /// </summary>
      public ISet<string> LoggingKeys { get; private set; }

      #endregion

      #region TimeTaskAndFlush

      public Task TimeTaskAndFlush(string loggingKey, Func<Task> getTaskFunc)
      {
         // Contract.Requires checks take effect only when the Code Contracts rewriter processes
         // the build. Otherwise nothing checks these arguments at run time.
         Contract.Requires(getTaskFunc != null);
         Contract.Requires(!string.IsNullOrWhiteSpace(loggingKey));
         Contract.Requires(getTaskFunc != null);
         // The delegate is called once and its task is returned as-is, with no timing and no
         // flush.
         return getTaskFunc();
      }

      public Task TimeTaskAndFlush<TLog>(string loggingKey, Func<Task> getTaskFunc, Func<TLog> getLogObjectFunc)
      {
         Contract.Requires(getTaskFunc != null);
         Contract.Requires(!string.IsNullOrWhiteSpace(loggingKey));
         Contract.Requires(getTaskFunc != null);
         Contract.Requires(getLogObjectFunc != null);
         // getLogObjectFunc is never called, so no log object is built.
         return getTaskFunc();
      }

      public Task<T> TimeTaskAndFlush<T>(string loggingKey, Func<Task<T>> getTaskFunc)
      {
         Contract.Requires(getTaskFunc != null);
         Contract.Requires(!string.IsNullOrWhiteSpace(loggingKey));
         Contract.Requires(getTaskFunc != null);
         // Awaiting the result yields the delegate task's own T.
         return getTaskFunc();
      }

      public Task<T> TimeTaskAndFlush<T, TLog>(string loggingKey, Func<Task<T>> getTaskFunc, Func<TLog> getLogObjectFunc)
      {
         Contract.Requires(getTaskFunc != null);
         Contract.Requires(!string.IsNullOrWhiteSpace(loggingKey));
         Contract.Requires(getTaskFunc != null);
         Contract.Requires(getLogObjectFunc != null);
         return getTaskFunc();
      }

      #endregion TimeTaskAndFlush

      #region TimeTask

      public Task TimeTask(string loggingKey, Func<Task> getTaskFunc)
      {
         Contract.Requires(getTaskFunc != null);
         Contract.Requires(!string.IsNullOrWhiteSpace(loggingKey));
         Contract.Requires(getTaskFunc != null);
         // Without a stopwatch, this behaves exactly like the TimeTaskAndFlush overload with the
         // same signature.
         return getTaskFunc();
      }

      public Task TimeTask<TLog>(string loggingKey, Func<Task> getTaskFunc, Func<TLog> getLogObjectFunc)
      {
         Contract.Requires(getTaskFunc != null);
         Contract.Requires(!string.IsNullOrWhiteSpace(loggingKey));
         Contract.Requires(getTaskFunc != null);
         Contract.Requires(getLogObjectFunc != null);
         return getTaskFunc();
      }

      public Task<T> TimeTask<T>(string loggingKey, Func<Task<T>> getTaskFunc)
      {
         Contract.Requires(getTaskFunc != null);
         Contract.Requires(!string.IsNullOrWhiteSpace(loggingKey));
         Contract.Requires(getTaskFunc != null);
         return getTaskFunc();
      }

      public Task<T> TimeTask<T, TLog>(string loggingKey, Func<Task<T>> getTaskFunc, Func<TLog> getLogObjectFunc)
      {
         Contract.Requires(getTaskFunc != null);
         Contract.Requires(!string.IsNullOrWhiteSpace(loggingKey));
         Contract.Requires(getTaskFunc != null);
         Contract.Requires(getLogObjectFunc != null);
         return getTaskFunc();
      }

      #endregion TimeTask

      #region TimeAction

      public void TimeAction(string loggingKey, Action action)
      {
         Contract.Requires(action != null);
         Contract.Requires(!string.IsNullOrWhiteSpace(loggingKey));
         Contract.Requires(action != null);
         // The action runs synchronously, and its exceptions propagate unchanged to the caller.
         action();
      }

      public void TimeAction<TLog>(string loggingKey, Action action, Func<TLog> getLogObjectFunc)
      {
         Contract.Requires(action != null);
         Contract.Requires(!string.IsNullOrWhiteSpace(loggingKey));
         Contract.Requires(action != null);
         Contract.Requires(getLogObjectFunc != null);
         action();
      }

      #endregion TimeAction

      #region TimeFunc

      public T TimeFunc<T>(string loggingKey, Func<T> func)
      {
         Contract.Requires(func != null);
         Contract.Requires(!string.IsNullOrWhiteSpace(loggingKey));
         Contract.Requires(func != null);
         // func's return value is passed straight back.
         return func();
      }

      public T TimeFunc<T, TLog>(string loggingKey, Func<T> func, Func<TLog> getLogObjectFunc)
      {
         Contract.Requires(func != null);
         Contract.Requires(!string.IsNullOrWhiteSpace(loggingKey));
         Contract.Requires(func != null);
         Contract.Requires(getLogObjectFunc != null);
         return func();
      }

      #endregion TimeFunc

      #region Other methods

      public void AddTimeEntry(string timeLoggingKey, long elapsedMillisecond)
      {
         // The elapsed value is ignored, including zero or negative numbers.
         Contract.Requires(!string.IsNullOrWhiteSpace(timeLoggingKey));
      }

      public void AddEntry(string loggingKey, object logValue)
      {
         Contract.Requires(!string.IsNullOrWhiteSpace(loggingKey));
      }

      public void AddEntries(IDictionary<string, object> loggingObjects)
      {
         // Only the dictionary reference is constrained. Its entries are not read.
         Contract.Requires(loggingObjects != null);
      }

      public void AddCompositeEntry<TLog>(string key, TLog logEntry, long milliseconds)
      {
         // logEntry and milliseconds are dropped without being stored.
         Contract.Requires(!string.IsNullOrWhiteSpace(key));
      }

      public IDisposable GetDisposableTimer(string loggingKey)
      {
         Contract.Requires(!string.IsNullOrWhiteSpace(loggingKey));
         // Each call creates a new handle over an empty lambda, so disposing it records nothing.
         return new DisposableHandle(() => { });
      }

      #endregion
   }
}
