/*
 * Owns the live topics, keyed by Excel topic id. CreateTopic builds a topic through the factory,
 * subscribes it and forwards its value changes as TopicUpdated; RemoveTopic and Dispose detach and
 * unsubscribe topics. Connection status events go straight through to the data feed helper.
 */
namespace RtdServer
{
    using System;
    using System.Collections.Generic;
    using global::RtdServer.DataFeed;
    using global::RtdServer.Fql;
    using global::RtdServer.TopicFactory;

    public class RtdServer : IDisposable
	{
		private readonly IDataFeedHelper _datafeedHelper;

		private readonly IFqlHelper _fqlHelper;

		private readonly Dictionary<long, ITopic> _abstractTopicMap = new Dictionary<long, ITopic>();

		/// <summary>
		/// Uses the asynchronous data feed wrapper by default.
		/// </summary>
		public RtdServer(IFqlHelper fqlHelper) : this(fqlHelper, new AsyncWrapperOnDfHelper()) { }

		public RtdServer(IFqlHelper fqlHelper, IDataFeedHelper datafeedHelper)
		{
			_fqlHelper = fqlHelper;
			_datafeedHelper = datafeedHelper;
		}

		/// <summary>
		/// Detaches and unsubscribes every topic before disposing the helpers those topics use.
		/// </summary>
		public void Dispose()
		{
			foreach (var topic in _abstractTopicMap.Values)
			{
				topic.ValueChanged -= TopicValueChangedHandler;
				topic.Unsubscribe();
			}

			_abstractTopicMap.Clear();

			_datafeedHelper.Dispose();
			_fqlHelper.Dispose();
		}

		public ITopicValue CreateTopic(int topicId, string ticker, string formula)
		{
			var topic = RtdTopicFactory.CreateTopic(topicId, ticker, formula, _datafeedHelper, _fqlHelper);
			_abstractTopicMap[topicId] = topic;

			// The handler is attached before Subscribe, so a change raised during subscription is
			// forwarded; the returned value is whatever the topic holds right after subscribing.
			topic.ValueChanged += TopicValueChangedHandler;
			topic.Subscribe();

			return topic.Value;
		}

		/// <summary>
		/// Ids that are not in the map are ignored, so a repeated removal does nothing.
		/// </summary>
		public void RemoveTopic(int topicId)
		{
			ITopic topic;
			if (!_abstractTopicMap.TryGetValue(topicId, out topic))
			{
				return;
			}

			topic.ValueChanged -= TopicValueChangedHandler;
			topic.Unsubscribe();

			_abstractTopicMap.Remove(topicId);
		}

		public void RefreshFqlTopicsIfRequired()
		{
			_fqlHelper.RefreshFqlTopicsIfRequired();
		}

		public void ConnectToDatafeed()
		{
			_datafeedHelper.Connect();
		}

		private void TopicValueChangedHandler(object sender, TopicValueChangedEventArgs args)
		{
			OnTopicUpdated(args);
		}

		public event EventHandler<TopicValueChangedEventArgs> TopicUpdated;

		private void OnTopicUpdated(TopicValueChangedEventArgs args)
		{
			EventHelper.Raise(TopicUpdated, this, args);
		}

		public event EventHandler<ConnectionStatusChangedEventArgs> ConnectionStatusChanged
		{
			add { _datafeedHelper.ConnectionStatusChanged += value; }
			remove { _datafeedHelper.ConnectionStatusChanged -= value; }
		}
	}
}
