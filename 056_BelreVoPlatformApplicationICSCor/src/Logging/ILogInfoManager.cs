using System;

namespace BelreVo.Platform.Application.ICS.Core.Logging
{
    /// <summary>
    /// Interface for entry manager that keeps track of log entries
    /// </summary>
    public interface ILogInfoManager : IBaseLogInfoManager
    {
        /// <summary>
        /// Event to notify when logging finished through <see cref="Util.TimingLogger"/> to log into expert
        /// </summary>
        event EventHandler<Core.Logging.DoneLoggingEventArgs> OnDoneLogging;

        /// <summary>
        /// Clears all the log entries.
        /// </summary>
        void FlushLoggingContents();

        /// <summary>
        /// The key for this ILogInfoManager
        /// </summary>
        string LoggingKey { get; }
    }
}
