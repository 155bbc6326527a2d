/*
 * Collects log items in a dictionary shared by all Add methods and guarded by one lock, then
 * writes the whole set as JSON through the injected logger on flush. Repeated keys never
 * overwrite: plain entries get numbered suffixes, time entries are summed with a separate count,
 * and composite entries accumulate inside one CompositeLogEntry. Flush asks the OnDoneLogging
 * handler whether to write. Only when it sets ActuallyFlush is the dictionary swapped for an empty
 * one and its old contents sent out.
 */
using BelreVo.Platform.Application.ICS.Core;
using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using BelreVo.Platform.Application.ICS.Core.Logging;
using log4net;

namespace BelreVo.Platform.Application.ICS.Model.Logging
{
    public sealed class LogInfoManager : BaseLogInfoManager, ILogInfoManager
    {
        private static readonly ILog Log = LogManager.GetLogger(typeof (LogInfoManager));
        private readonly TaskWrapper _taskWrapper;
        private readonly ILogger _logger;
        private readonly string _propertyName;
        private readonly object _lockObject;
        private EventHandler<DoneLoggingEventArgs> _onDoneLogging;
        /// <summary>
        /// Replaced rather than cleared on each write, which is why it is not readonly. All access
        /// goes through _lockObject.
        /// </summary>
        private Dictionary<string, object> _loggingItemsDictionary;

        public LogInfoManager(ICoordinator coordinator, ILogger logger, string loggingKey, string propertyName) : base(coordinator)
        {
            Contract.Requires(coordinator != null);
            Contract.Requires(logger != null);
            Contract.Requires(!string.IsNullOrWhiteSpace(propertyName));
            Contract.Requires(!string.IsNullOrEmpty(loggingKey));
            _loggingItemsDictionary = new Dictionary<string, object>();
            _lockObject = new object();

            _taskWrapper = new TaskWrapper(coordinator);
            _logger = logger;
            LoggingKey = loggingKey;
            _propertyName = propertyName;
        }

        /// <summary>
        /// Logging key passed to the logger when the collected items are written.
        /// </summary>
        public string LoggingKey
        {
            get;
            private set;
        }

        public event EventHandler<DoneLoggingEventArgs> OnDoneLogging
        {
            add
            {
                _onDoneLogging = value;
            }
            remove
            {
                _onDoneLogging -= value;
            }
        }

        private bool RaiseOnDoneLogging()
        {
            // Copying the handler to a local keeps the null check and the call on the same
            // delegate, even if it is removed in between.
            var limSnapshotLog = _onDoneLogging;
            if (limSnapshotLog != null)
            {
                var args = new DoneLoggingEventArgs();
                // Raise the OnDoneLogging event 
                limSnapshotLog(this, args);
                return args.ActuallyFlush;
            }
            // With no handler nothing is written, so collected items stay until a handler asks for
            // a flush.
            return false;
        }

        public override void AddTimeEntry(string timeLoggingKey, long elapsedMilliseconds)
        {
            Contract.Requires(!String.IsNullOrWhiteSpace(timeLoggingKey));
            Contract.Requires(!string.IsNullOrWhiteSpace(timeLoggingKey));
            bool needsMask = false;
            object oldValue = null;
            lock (_lockObject)
            {
                // AddTimeEntry("Load", 10) then ("Load", 15) leaves Load = 25 and Load_Count = 2.
                // A third call with 5 gives 30 and 3. A key with no _Count entry has been added
                // only once.
                if (_loggingItemsDictionary.ContainsKey(timeLoggingKey))
                {
                    if (!(_loggingItemsDictionary[timeLoggingKey] is long))
                    {
                        // A non-long value under the key cannot be summed, so the time replaces
                        // it. The old value is re-added after the lock through AddEntry, which
                        // stores it under a suffixed key such as Load_1.
                        Log.InfoFormat("Tried to log time key that can't be consoldiated:{0}",
                            timeLoggingKey);
                        oldValue = _loggingItemsDictionary[timeLoggingKey];
                        needsMask = true;
                        _loggingItemsDictionary[timeLoggingKey] = elapsedMilliseconds;
                    }
                    else
                    {
                        var existingValue = (long)_loggingItemsDictionary[timeLoggingKey];
                        // checked makes an overflowing sum throw OverflowException instead of
                        // wrapping.
                        _loggingItemsDictionary[timeLoggingKey] = checked(existingValue + elapsedMilliseconds);
                        if (_loggingItemsDictionary.ContainsKey(timeLoggingKey + "_Count"))
                        {
                            var existingCountValue = (long)_loggingItemsDictionary[timeLoggingKey + "_Count"];
                            _loggingItemsDictionary[timeLoggingKey + "_Count"] = checked(existingCountValue + 1);
                        }
                        else
                        {
                            // The count starts at 2 because this is the key's second time; the
                            // first add writes no count.
                            _loggingItemsDictionary[timeLoggingKey + "_Count"] = 2L;
                        }
                    }
                }
                else
                {
                    _loggingItemsDictionary[timeLoggingKey] = elapsedMilliseconds;
                }
            }

            if (needsMask)
            {
                AddEntry(timeLoggingKey, oldValue);
            }
        }

        public override void AddEntry(string key, object value)
        {
            Contract.Requires(!String.IsNullOrWhiteSpace(key));
            Contract.Requires(!String.IsNullOrWhiteSpace(key));
            lock (_lockObject)
            {
                if (_loggingItemsDictionary.ContainsKey(key))
                {
                    // Finds the first free numbered key: with "A" and "A_1" taken, the value goes
                    // to "A_2".
                    var counter = 1;
                    var tempKey = key + "_" + counter;
                    while (_loggingItemsDictionary.ContainsKey(tempKey))
                    {
                        counter = checked(counter + 1);
                        tempKey = key + "_" + counter;
                    }
                    _loggingItemsDictionary[tempKey] = value;
                }
                else
                {
                    _loggingItemsDictionary[key] = value;
                }
            }
        }

        public override void AddEntries(IDictionary<string, object> loggingObjects)
        {
            Contract.Requires(loggingObjects != null);
            Contract.Requires(loggingObjects != null);
            loggingObjects.ForEach(kvp => AddEntry(kvp.Key, kvp.Value));
        }

        /// <summary>
        /// The dictionary is read and changed here under the lock.
        /// </summary>
        public override void AddCompositeEntry<TLog>(string key, TLog logEntry, long milliseconds)
        {
            Contract.Requires(!String.IsNullOrWhiteSpace(key));
            lock (_lockObject)
            {
                // The as cast yields null when the key already holds something other than a
                // CompositeLogEntry.
                var value = _loggingItemsDictionary.GetOrAdd(key, k => new CompositeLogEntry()) as CompositeLogEntry;
                if ((value) == null)
                {
                    // The old value is kept under a suffixed key before the composite takes its
                    // place. Calling AddEntry while holding the lock works because a C# lock is
                    // re-entrant for the same thread.
                    AddEntry(key, _loggingItemsDictionary[key]);

                    value = new CompositeLogEntry();
                    _loggingItemsDictionary[key] = value;
                }

                value.AddObjectEntry(logEntry, milliseconds);
            }
        }

        public void FlushLoggingContents()
        {
            Flush(); //this is for interfaces
        }

        protected override void Flush()
        {
           
            if (!RaiseOnDoneLogging())
            {
                return;
            }
            LogItemsOffBox();
            
        }

        private void LogItemsOffBox()
        {
            Dictionary<string, object> loggingItemsDictionary;
            lock (_lockObject)
            {
                // Swapping the dictionary under the lock lets adders continue at once. Entries
                // added after the swap belong to the next flush, and the JSON write runs outside
                // the lock.
                loggingItemsDictionary = _loggingItemsDictionary;
                _loggingItemsDictionary = new Dictionary<string, object>();
            }

            _logger.LogJson(LoggingKey, loggingItemsDictionary, _propertyName);
        }
    }
}
