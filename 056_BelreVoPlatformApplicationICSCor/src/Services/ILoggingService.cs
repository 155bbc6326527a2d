using System.Collections.Generic;
using BelreVo.Platform.Application.ICS.Core.Logging;

namespace BelreVo.Platform.Application.ICS.Core.Services
{
    /// <summary>
    /// Service that supports programmatic logging management. This service is a root service as it defines logging
    /// needed for services from other dependent packages. The scope of this service will be App wide (i.e. one slow log and
    /// cleanup across all services during startup; in addtion, slow logs and cleanup follow after App-loaded but before
    /// Pre-launched and can continue after that (for example, if a ws call is made from the main window)).
    /// 
    /// There is no notion here of which Package calls a service and because a service instance can be shared, there is no context there that could
    /// determine that either, so we cannot, outside of using a logging key to attempt to synthesize calling context.
    /// </summary>
    public interface ILoggingService
    {
        /// <summary>
        /// Creates a log info manager for the logging key, or return existing one if the key is currently being used.
        /// This will not cause the logging info class to be created again in the log file if it is already
        /// created either previously or through the <see cref="ISwitchModelService.SwitchModel(int)" />
        /// </summary>
        /// <param name="loggingKey">The key to identify the logging primitive</param>
        /// <returns>A logging info manager for the log key</returns>
        ILogInfoManager CreateLogger(string loggingKey);

        /// <summary>
        /// Gets a log info manager for the logging key.
        /// If one is not created already, this method will throw an error.
        /// </summary>
        /// <param name="loggingKey">The key to identify the logging primitive</param>
        /// <returns>A log info manager for the log key</returns>
        ILogInfoManager GetLogger(string loggingKey);

        /// <summary>
        /// Gets a log info manager for the logging key. Creates one if it does not exist yet.
        /// </summary>
        /// <param name="loggingKey">The key to identify the logging primitive</param>
        /// <returns>A log info manager for the log key</returns>
        ILogInfoManager GetOrCreateLogger(string loggingKey);

        /// <summary>
        /// Gets the provided sets loggers.
        /// </summary>
        /// <param name="loggingKeys">The logging keys.</param>
        /// <returns>A collection manager for the given logging keys.</returns>
        ILoggerCollectionManager GetLoggers(ISet<string> loggingKeys);

        /// <summary>
        /// Determines if a logger currently exists in the dictionary and is still logging
        /// </summary>
        /// <param name="loggingKey">The key to identify the logging primitive</param>
        /// <returns>A bool indicating status of logging</returns>
        bool IsCurrentlyLoggingForKey(string loggingKey);
    }
}
