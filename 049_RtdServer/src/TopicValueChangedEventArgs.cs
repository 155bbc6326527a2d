/*
 * Event data that pairs a topic id with the topic's new value.
 */
namespace RtdServer
{
    using System;

    public class TopicValueChangedEventArgs : EventArgs
	{
		public TopicValueChangedEventArgs(long topicId, ITopicValue value)
		{
			TopicId = topicId;
			Value = value;
		}

		public long TopicId { get; protected set; }

		public ITopicValue Value { get; protected set; }
	}
}
