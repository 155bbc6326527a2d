namespace BelreVo.Platform.Application.ICS.Core.Logging
{
    /// <summary>
    /// <see cref="ILogInfoManager"/>
    /// </summary>
    public interface ILogger
    {
        /// <summary>
        /// Logs raw string as pass in without the additional envelope.
        /// </summary>
        /// <param name="eventName">The string log key associated with the string value logged.</param>
        /// <param name="value">The serial object</param>
        void LogRaw(string eventName, string value);

        /// <summary>
        /// Logs a object serializing using giant serializer with an envelope
        /// </summary>
        /// <typeparam name="T">The type of the object</typeparam>
        /// <param name="eventName">The string log key associated with the serialized event.</param>
        /// <param name="logItem">The object that is being logged</param>
        /// <param name="subEventName">Sub event name to be added as a tag</param>
        void LogJson<T>(string eventName,T logItem, string subEventName);


    }
}
