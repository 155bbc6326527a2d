/*
 * Fans every entry and flush out to a set of ILogInfoManager loggers, keyed by each logger's
 * LoggingKey. It inherits the timing methods from BaseLogInfoManager, so one timing becomes an
 * entry in every registered logger. Loggers are registered only by the constructor, through
 * AddLogger.
 */
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Core.Logging;
using System.Collections.Generic;
using System.Diagnostics.Contracts;

namespace BelreVo.Platform.Application.ICS.Model.Logging
{
    public sealed class LoggerCollectionManager : BaseLogInfoManager, ILoggerCollectionManager
    {
        private static readonly log4net.ILog Log = log4net.LogManager.GetLogger(typeof(LoggerCollectionManager));

        #region Private Fields

        private readonly Dictionary<string, ILogInfoManager> _loggersDictionary;
        private readonly TaskWrapper _taskWrapper;

        #endregion

        #region Public Properties

        /// <summary>
        /// Keys of the registered loggers. Because it is a set, a repeated key is held once.
        /// </summary>
        public ISet<string> LoggingKeys { get; private set; }

        #endregion Public Properties

        #region Public Constructors

        public LoggerCollectionManager(ICoordinator coordinator, ISet<ILogInfoManager> loggers)
            : base(coordinator)
        {
            Contract.Requires(coordinator != null);
            Contract.Requires(loggers != null);
            LoggingKeys = new HashSet<string>();
            _taskWrapper = new TaskWrapper(coordinator);
            _loggersDictionary = new Dictionary<string, ILogInfoManager>();
            loggers.ForEach(AddLogger);
        }

        #endregion Public Constructors

        #region Public Methods

        public override void AddTimeEntry(string timeLoggingKey, long elapsedMillisecond)
        {
            Contract.Requires(!string.IsNullOrWhiteSpace(timeLoggingKey));

            // Every registered logger receives the same key and time. With no loggers, the call
            // does nothing.
            _loggersDictionary.Values.ForEach(
                logger => logger.AddTimeEntry(timeLoggingKey, elapsedMillisecond));
        }

        public override void AddEntry(string loggingKey, object logValue)
        {
            Contract.Requires(!string.IsNullOrWhiteSpace(loggingKey));
            _loggersDictionary.Values.ForEach(
                logger => logger.AddEntry(loggingKey, logValue));
        }


        public override void AddEntries(IDictionary<string, object> loggingObjects)
        {
            Contract.Requires(loggingObjects != null);
            _loggersDictionary.Values.ForEach(logger => logger.AddEntries(loggingObjects));
        }

        public override void AddCompositeEntry<TLog>(string key, TLog logEntry, long milliseconds)
        {
            Contract.Requires(!string.IsNullOrWhiteSpace(key));
            // The same logEntry instance is handed to every logger, not a copy made here.
            _loggersDictionary.Values.ForEach(logger => logger.AddCompositeEntry(key, logEntry, milliseconds));
        }

        /// <summary>
        ///     Flushes the contents of every logger.
        /// </summary>
        protected override void Flush()
        {
            // Reached through the base class's flushing overloads and its flushing failure
            // callback.
            _loggersDictionary.Values.ForEach(logger => logger.FlushLoggingContents());
        }

        private void AddLogger(ILogInfoManager logger)
        {
            // The indexer is used instead of Add, so a later logger with an already-seen
            // LoggingKey replaces the earlier one without throwing. Only the last logger with that
            // key then receives entries.
            _loggersDictionary[logger.LoggingKey] = logger;
            LoggingKeys.Add(logger.LoggingKey);
        }

        #endregion Public Methods
    }
}
