using System;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace BelreVo.Platform.Application.ICS.Core.Logging
{
    /// <summary>
    /// Iterface for entry manager that keeps track of log entries
    /// </summary>
    public interface IBaseLogInfoManager
    {
        /// <summary>
        /// Invoke a <see cref="Func{Task}"/> and restart the needed Logging.<para/>
        /// This is meant as a convenience method around:<para/>
        ///    loginfomanager.RestartLogging();<para/>
        ///    await task.ContinueWith(...);<para/>
        /// When task completes, the schedule for logging is automatically set as a slow log and cleanup.
        /// </summary>
        /// <param name="getTaskFunc">The function that returns the <see cref="Task"/></param>
        /// <param name="loggingKey">The key for which this log will be recorded uner</param>
        /// <returns>Returns <see cref="Task"/> that wraps exectuion of passed in function.</returns>
        Task TimeTaskAndFlush(string loggingKey, Func<Task> getTaskFunc);

        /// <summary>
        /// Invoke a <see cref="Func{Task}"/> and restart the needed Logging.<para/>
        /// This is meant as a convenience method around:<para/>
        ///    loginfomanager.RestartLogging();<para/>
        ///    await task.ContinueWith(...);<para/>
        /// When task completes, the schedule for logging is automatically set as a slow log and cleanup.
        /// </summary>
        /// <typeparam name="TLog">The type of the logged item</typeparam>
        /// <param name="getTaskFunc">The function that returns the <see cref="Task"/></param>
        /// <param name="loggingKey">The key for which this log will be recorded uner</param>
        /// <param name="getLogObjectFunc">The function that returns the log object to record</param>
        /// <returns>Returns <see cref="Task"/> that wraps exectuion of passed in function.</returns>
        Task TimeTaskAndFlush<TLog>(string loggingKey, Func<Task> getTaskFunc, Func<TLog> getLogObjectFunc);

        /// <summary>
        /// Invoke a <see cref="Func{Task}"/> and restart the needed Logging.<para/>
        /// This is meant as a convenience method around:<para/>
        ///    loginfomanager.RestartLogging();<para/>
        ///    await task.ContinueWith(...);<para/>
        /// When task completes, the schedule for logging is automatically set as a slow log and cleanup.
        /// </summary>
        /// <typeparam name="T">Type returned by <see cref="Task"/></typeparam>
        /// <param name="getTaskFunc">The function that returns the <see cref="Task"/></param>
        /// <param name="loggingKey">The key for which this log will be recorded uner</param>
        /// <returns>Returns <see cref="Task"/> that wraps exectuion of passed in function.</returns>
        Task<T> TimeTaskAndFlush<T>(string loggingKey, Func<Task<T>> getTaskFunc);

        /// <summary>
        /// Invoke a <see cref="Func{Task}"/> and restart the needed Logging.<para/>
        /// This is meant as a convenience method around:<para/>
        ///    loginfomanager.RestartLogging();<para/>
        ///    await task.ContinueWith(...);<para/>
        /// When task completes, the schedule for logging is automatically set as a slow log and cleanup.
        /// </summary>
        /// <typeparam name="T">Type returned by <see cref="Task"/></typeparam>
        /// <typeparam name="TLog">The type of the logged item</typeparam>
        /// <param name="getTaskFunc">The function that returns the <see cref="Task"/></param>
        /// <param name="loggingKey">The key for which this log will be recorded uner</param>
        /// <param name="getLogObjectFunc">The function that returns the log object to record</param>
        /// <returns>Returns <see cref="Task"/> that wraps exectuion of passed in function.</returns>
        Task<T> TimeTaskAndFlush<T, TLog>(string loggingKey, Func<Task<T>> getTaskFunc, Func<TLog> getLogObjectFunc);

        /// <summary>
        /// Invoke a <see cref="Func{Task}"/> and log its execution time
        /// </summary>
        /// <param name="loggingKey">The key for which this log will be recorded uner</param>
        /// <param name="getTaskFunc">The function that returns the <see cref="Task"/></param>
        /// <returns>Returns <see cref="Task"/> that wraps exectuion of passed in function.</returns>
        Task TimeTask(string loggingKey, Func<Task> getTaskFunc);

        /// <summary>
        /// Invoke a <see cref="Func{Task}"/> and log its execution time
        /// </summary>
        /// <typeparam name="TLog">The type of the logged item</typeparam>
        /// <param name="loggingKey">The key for which this log will be recorded uner</param>
        /// <param name="getTaskFunc">The function that returns the <see cref="Task"/></param>
        /// <param name="getLogObjectFunc">The function that returns the log object to record</param>
        /// <returns>Returns <see cref="Task"/> that wraps exectuion of passed in function.</returns>
        Task TimeTask<TLog>(string loggingKey, Func<Task> getTaskFunc, Func<TLog> getLogObjectFunc);

        /// <summary>
        /// Invoke a <see cref="Func{Task}"/> and log its execution time
        /// </summary>
        /// <typeparam name="T">Type returned by <see cref="Task"/></typeparam>
        /// <param name="loggingKey">The key for which this log will be recorded uner</param>
        /// <param name="getTaskFunc">The function that returns the <see cref="Task"/></param>
        /// <returns>Returns <see cref="Task"/> that wraps exectuion of passed in function.</returns>
        Task<T> TimeTask<T>(string loggingKey, Func<Task<T>> getTaskFunc);

        /// <summary>
        /// Invoke a <see cref="Func{Task}"/> and log its execution time
        /// </summary>
        /// <typeparam name="T">Type returned by <see cref="Task"/></typeparam>
        /// <typeparam name="TLog">The type of the logged item</typeparam>
        /// <param name="loggingKey">The key for which this log will be recorded uner</param>
        /// <param name="getTaskFunc">The function that returns the <see cref="Task"/></param>
        /// <param name="getLogObjectFunc">The function that returns the log object to record</param>
        /// <returns>Returns <see cref="Task"/> that wraps exectuion of passed in function.</returns>
        Task<T> TimeTask<T, TLog>(string loggingKey, Func<Task<T>> getTaskFunc, Func<TLog> getLogObjectFunc);

        /// <summary>
        /// Invoke an <see cref="Action"/> and log its execution time
        /// </summary>
        /// <param name="loggingKey">The key for which this log will be recorded uner</param>
        /// <param name="action">The action to invoke</param>
        void TimeAction(string loggingKey, Action action);

        /// <summary>
        /// Invoke an <see cref="Action"/> and log its execution time
        /// </summary>
        /// <typeparam name="TLog">The type of the logged item</typeparam>
        /// <param name="loggingKey">The key for which this log will be recorded uner</param>
        /// <param name="action">The action to invoke</param>
        /// <param name="getLogObjectFunc">The function that returns the log object to record</param>
        void TimeAction<TLog>(string loggingKey, Action action, Func<TLog> getLogObjectFunc);

        /// <summary>
        /// Invoke an <see cref="Action"/> and log its execution time
        /// </summary>
        /// <typeparam name="T">The type of the result of the function</typeparam>
        /// <param name="loggingKey">The key for which this log will be recorded uner</param>
        /// <param name="func">The function to invoke</param>
        T TimeFunc<T>(string loggingKey, Func<T> func);

        /// <summary>
        /// Invoke an <see cref="Action"/> and log its execution time
        /// </summary>
        /// <typeparam name="T">The type of the result of the function</typeparam>
        /// <typeparam name="TLog">The type of the logged item</typeparam>
        /// <param name="loggingKey">The key for which this log will be recorded uner</param>
        /// <param name="func">The function to invoke</param>
        /// <param name="getLogObjectFunc">The function that returns the log object to record</param>
        T TimeFunc<T, TLog>(string loggingKey, Func<T> func, Func<TLog> getLogObjectFunc);

        /// <summary>
        /// Add time entry log
        /// </summary>
        /// <param name="timeLoggingKey">The key for which this log will be recorded uner</param>
        /// <param name="elapsedMillisecond">The amount of time taken</param>
        void AddTimeEntry(string timeLoggingKey, long elapsedMillisecond);

        /// <summary>
        /// Add log entry to <see cref="ILogInfoManager"/>
        /// </summary>
        /// <param name="loggingKey">The key for which this log will be recorded uner</param>
        /// <param name="logValue">The String object or Object. In case of Object, Logger Service would serialize it before logging it.</param>
        void AddEntry(string loggingKey, object logValue);

        /// <summary>
        /// Add log entry to <see cref="ILogInfoManager"/>
        /// </summary>
        /// <param name="loggingObjects">The IDictionary mapping of loggingKey to value.</param>
        void AddEntries(IDictionary<string, object> loggingObjects);

        /// <summary>
        /// Add a log entry that contains multiple items, stored as a dictionary in the result.<para/>
        /// i.e. you have some method that calls a service multiple times, you would "loop" over the subkeys and invoke this method for each time<para/>
        ///    you are able to mark the begin and end of a block as well and this method will still accomplish the time logging<para/>
        /// </summary>
        /// <typeparam name="TLog">The type of the logged item</typeparam>
        /// <param name="key">The key under which the multi access will be recorded.  For instance, passin "Versions" (keep in mind plural)<para/>
        ///     would yield this in the output "Versions" : [item, item]<para/>
        ///     while if you pass "Version" (not plural) it would yield:<para/>
        ///     "Version" : {"items" : [item, item]}
        /// </param>
        /// <param name="logEntry">The log entry item</param>
        /// <param name="milliseconds">The number of milliseconds taken to execute the access</param>
        void AddCompositeEntry<TLog>(string key, TLog logEntry, long milliseconds);

        /// <summary>
        /// Get a <see cref="IDisposable"/> object that times its use.  This is meant to be used within a using block.  Passing it to the statement:<para/>
        /// using(var timer = logger.GetDisposableTimer(loggingKey))<para/>
        /// will time the statements that follow it.<para/>
        /// the timer begins at the time this method is called<para/>
        /// and ends at the point of disposing
        /// </summary>
        /// <param name="loggingKey">The key under which the multi access will be recorded.</param>
        /// <returns>Returns disposable object under which the execution time will be measured.</returns>
        IDisposable GetDisposableTimer(string loggingKey);
    }
}
