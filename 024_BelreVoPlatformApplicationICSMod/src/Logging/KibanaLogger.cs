/*
 * Sends usage events to LogUsageUtilities, either as a raw string value or as an item logged as
 * JSON under an event and sub-event name.
 */
using System.Diagnostics.Contracts;
using BelreVo.Platform.Application.ICS.Core.Logging;
using BelreVo.Platform.Application.ICS.General.Utilities;

namespace BelreVo.Platform.Application.ICS.Model.Logging
{
    public class KibanaLogger : ILogger
    {
        public void LogRaw(string eventName, string value)
        {
            Contract.Requires(!string.IsNullOrWhiteSpace(eventName));
            LogUsageUtilities.LogAsRawValue(eventName, value);
        }

        /// <summary>
        /// The item must be non-null and both names non-blank. LogAsJsonValue takes subEventName
        /// before logItem.
        /// </summary>
        public void LogJson<T>(string eventName, T logItem, string subEventName)
        {
            Contract.Requires(!string.IsNullOrWhiteSpace(subEventName));
            Contract.Requires(!string.IsNullOrWhiteSpace(eventName));
            Contract.Requires(logItem != null);
            LogUsageUtilities.LogAsJsonValue(eventName, subEventName, logItem);
        }
    }
}
