/*
 * A topic value holds either data or an error kind explaining why there is no data. The
 * Description attributes give readable text for each error kind. Values implement IEquatable so
 * two values can be compared directly.
 */
using System;
using System.ComponentModel;

namespace RtdServer
{
    public enum TopicErrorType
    {
        [Description("A non-specific error occurred")]
        Generic,
        [Description("The ticker is missing realtime data")]
        RealtimeMissing,
        [Description("The FQL query returned NA")]
        FqlNa,
        [Description("The primary field for the topic was present but empty")]
        FieldEmpty,
        [Description("The user does not have caccess for realtime data")]
        NotEntitled,
        [Description("The field for the ticker is not present in datafeed")]
        RealTimeFieldMissing,
        [Description("The ticker has been renamed")]
        TickerRenamed,
        /// <summary>
        /// This is the state before any data or error has arrived for the topic.
        /// </summary>
        [Description("No data / error received yet")]
        WaitingForData,
    }

    public interface ITopicValue : IEquatable<ITopicValue>
    {
        bool HasData { get; }
        TopicErrorType Error { get; }
        object Data { get; }
    }
}
