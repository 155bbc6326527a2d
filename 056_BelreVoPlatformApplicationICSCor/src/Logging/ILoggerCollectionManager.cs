using System.Collections.Generic;

namespace BelreVo.Platform.Application.ICS.Core.Logging
{
    /// <summary>
    /// <see cref="ILogInfoManager"/>
    /// </summary>
    public interface ILoggerCollectionManager : IBaseLogInfoManager
    {
        /// <summary>
        /// Provides access to the logging keys for this collection manager.
        /// </summary>
        ISet<string> LoggingKeys { get; }
    }
}
