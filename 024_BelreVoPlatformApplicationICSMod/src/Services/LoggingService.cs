/*
 * Hands out reference-counted loggers keyed by string, so nested code asking for the same key
 * shares one LogInfoManager and only the outermost release flushes it. CreateLogger adds a
 * reference for a key and returns the shared manager. GetLogger returns that manager without
 * counting, or a passthrough when the key is inactive, and GetOrCreateLogger chooses between the
 * two. Each manager's OnDoneLogging event comes back into OnDoneLoggingHandler, which drops a
 * reference and allows the real flush only at zero, after recording how many requests were nested.
 * All three dictionaries are shared state guarded by _lockObject, and the NoLock helpers expect
 * the caller to hold it already.
 */
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Core.Logging;
using BelreVo.Platform.Application.ICS.Core.Services;
using BelreVo.Platform.Application.ICS.Model.Logging;
using log4net;
using System;
using System.Collections.Generic;
using System.ComponentModel.Composition;
using System.Diagnostics.Contracts;
using System.Linq;
using LoggingConstants = BelreVo.Platform.Application.ICS.Model.Logging.LoggingConstants;

namespace BelreVo.Platform.Application.ICS.Model.Services
{
    [Export(typeof(ILoggingService))]
    [PartCreationPolicy(CreationPolicy.Shared)]
    public class LoggingService : ILoggingService
    {
        /// <summary>
        /// Static log4net logger for the service's own error reports, separate from the injected
        /// ILogger that each manager receives.
        /// </summary>
        private static readonly ILog Log = LogManager.GetLogger(typeof(LoggingService));

        private const string _propertyName = "Info";

        private readonly ICoordinator _coordinator;
        /// <summary>
        /// One manager per key. Entries are added on first creation and this class never removes
        /// them, so a key that finished logging reuses the same manager later.
        /// </summary>
        private readonly Dictionary<string, ILogInfoManager> _loggersDictionary;
        private readonly ILogger _logger;

        // maps logging keys-> counter showing how many times logger loggingKey has been requested.
        private readonly Dictionary<string, int> _loggerRefCount;

        // this is used for logging nesting, the nested objects don't log the introduction to a logger, rather the outer logger add a RefCountIncrements
        // entry into the track of what changes have happened
        private readonly Dictionary<string, int> _loggerMaxRefCount;

        /// <summary>
        /// Guards all three dictionaries; every read or write of them happens under this lock.
        /// </summary>
        private readonly object _lockObject;

        [ImportingConstructor]
        public LoggingService(ICoordinator coordinator, ILogger logger)
        {
            Contract.Requires(coordinator != null);
            Contract.Requires(logger != null);

            _loggersDictionary = new Dictionary<string, ILogInfoManager>();
            _loggerRefCount = new Dictionary<string, int>();
            _loggerMaxRefCount = new Dictionary<string, int>();
            _lockObject = new object();

            _coordinator = coordinator;
            _logger = logger;
        }

        /// <summary>
        /// The caller must hold _lockObject. Raises both the live count and its high-water partner,
        /// each starting from 0 for a key not seen before.
        /// </summary>
        private void IncrementRefCount(string loggingKey)
        {
            // increment logging counter.
            var refCount = _loggerRefCount.GetOrAdd(loggingKey, (key) => 0);

            _loggerRefCount[loggingKey] = refCount + 1;

            // -- also increment the max refCount, which only resets when the refCount resets
            var maxRefCount = _loggerMaxRefCount.GetOrAdd(loggingKey, (key) => 0);

            _loggerMaxRefCount[loggingKey] = maxRefCount + 1;
        }

        public ILogInfoManager GetLogger(string loggingKey)
        {
            // A key with no count or a count of 0 gets a passthrough instead of a real manager, so
            // GetLogger alone never starts logging.
            if (!IsCurrentlyLoggingForKey(loggingKey))
            {
                return new PassthroughLogManager(loggingKey);
            }

            // Passing false means this lookup adds no reference, so no matching done-logging event
            // is needed for it.
            var manager = GetCreateLoggerImpl(loggingKey, false);

            Contract.Ensures(Contract.Result<ILogInfoManager>() != null);
            return manager;
        }

        public ILogInfoManager CreateLogger(string loggingKey)
        {
            var manager = GetCreateLoggerImpl(loggingKey, true);

            Contract.Ensures(Contract.Result<ILogInfoManager>() != null);
            return manager;
        }

        private ILogInfoManager GetCreateLoggerImpl(string loggingKey, bool increaseRef)
        {
            // The count increment and the dictionary insert share one lock, so a key whose count
            // is above zero already has its manager in _loggersDictionary; GetLoggers relies on
            // that.
            lock (_lockObject)
            {
                if (increaseRef)
                {
                    IncrementRefCount(loggingKey);
                }

                // If the Logger is in the dictionary (which might happen if we're nesting via Guid vs custom key 
                // we can early abort rather than create another logger.
                if (_loggersDictionary.ContainsKey(loggingKey))
                {
                    return _loggersDictionary[loggingKey];
                }

                var infoManager = new LogInfoManager(_coordinator, _logger, loggingKey, _propertyName);

                // Subscribed only at creation, because later calls return the existing instance
                // before reaching this line.
                infoManager.OnDoneLogging += OnDoneLoggingHandler;

                _loggersDictionary[loggingKey] = infoManager;
                return infoManager;
            }
        }

        public ILogInfoManager GetOrCreateLogger(string loggingKey)
        {
            // For an active key this joins the existing logger without adding a reference. For an
            // inactive key it creates or reuses the manager and counts one reference.
            var manager = IsCurrentlyLoggingForKey(loggingKey) ? GetLogger(loggingKey) : CreateLogger(loggingKey);

            Contract.Ensures(Contract.Result<ILogInfoManager>() != null);
            return manager;
        }

        public ILoggerCollectionManager GetLoggers(ISet<string> loggingKeys)
        {
            Contract.Requires(loggingKeys != null);
            Contract.Requires(loggingKeys != null);

            ISet<ILogInfoManager> loggers = new HashSet<ILogInfoManager>();

            ILoggerCollectionManager manager;

            lock (_lockObject)
            {
                // if there are no active loggers, return a passthrough
                if (loggingKeys.All(key => !IsCurrentlyLoggingForKeyNoLock(key)))
                {
                    manager = new PassthroughLoggerCollectionManager(loggingKeys);
                }
                else
                {
                    /* -- gather active loggers into the collection -- */
                    foreach (var key in loggingKeys)
                    {
                        if (IsCurrentlyLoggingForKeyNoLock(key))
                        {
                            loggers.Add(_loggersDictionary[key]);
                        }
                    }
                    manager = new LoggerCollectionManager(_coordinator, loggers);
                }
            }

            return manager;
        }

        private bool IsCurrentlyLoggingForKeyNoLock(string loggingKey)
        {
            if (!_loggerRefCount.ContainsKey(loggingKey))
            {
                return false;
            }

            return _loggerRefCount[loggingKey] > 0;
        }

        public bool IsCurrentlyLoggingForKey(string loggingKey)
        {
            lock (_lockObject)
            {
                return IsCurrentlyLoggingForKeyNoLock(loggingKey);
            }
        }

        /// <summary>
        /// Decides whether a done signal is the final release. Example: two CreateLogger calls for
        /// "k" give count 2 and max 2. The first done event lowers the count to 1 and returns
        /// without flushing. The second lowers it to 0, adds RefCountIncrements = 2, resets both
        /// counts and sets ActuallyFlush.
        /// </summary>
        private void OnDoneLoggingHandler(object sender, DoneLoggingEventArgs args)
        {
            if (!(sender is ILogInfoManager))
            {
                return;
            }

            lock (_lockObject)
            {
                ILogInfoManager manager = (ILogInfoManager) sender;

                // Returns before decrementing, so a stray event cannot push a count below zero or
                // touch a key this service never created.
                if (CheckForFlushErrorsNoLock(manager.LoggingKey))
                {
                    return;
                }

                var refCount = --_loggerRefCount[manager.LoggingKey];
                if (refCount > 0)
                {
                    return;
                }

                manager.AddEntry(LoggingConstants.RefCountIncrements, _loggerMaxRefCount[manager.LoggingKey]);
                _loggerRefCount[manager.LoggingKey] = 0;
                _loggerMaxRefCount[manager.LoggingKey] = 0;

                args.ActuallyFlush = true;
            }
        }

        /// <summary>
        /// Returns true, after logging an error, when the key has no manager here or no outstanding
        /// reference; the handler then leaves the args untouched.
        /// </summary>
        private bool CheckForFlushErrorsNoLock(string loggingKey)
        {
            if (!_loggersDictionary.ContainsKey(loggingKey))
            {
                Log.ErrorFormat("Logging Service tried to flush a logger it doesn't hold: {0}", loggingKey);
                return true;
            }
            if (!_loggerRefCount.ContainsKey(loggingKey) || _loggerRefCount[loggingKey] == 0)
            {
                Log.ErrorFormat("Logger with key {0} tried flushing at an invalid time.", loggingKey);
                return true;
            }

            return false;
        }
    }
}
