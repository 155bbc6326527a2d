/*
 * Base for a real-time topic that holds a typed value. Subclasses supply the subscribe and
 * unsubscribe work. Setting TypedValue raises ValueChanged with the topic id whenever the new
 * value differs from the current one.
 */
namespace RtdServer
{
    using System;

    public abstract class AbstractTopic<T> : ITopic
    {
        /// <summary>
        /// True from a successful SubscribeImpl until the matching UnsubscribeImpl, which makes
        /// repeated Subscribe or Unsubscribe calls do nothing.
        /// </summary>
        private bool _subscribed;
        private TopicValue<T> _value = new TopicValue<T>(TopicErrorType.WaitingForData);

        protected AbstractTopic(long topicId)
        {
            TopicId = topicId;
        }

        protected abstract void SubscribeImpl();

        protected abstract void UnsubscribeImpl();

        public ITopicValue Value { get { return _value; } }
        public string RtpFormula { get; set; }
        public string Ticker { get; set; }
        public long TopicId { get; private set; }

        public void Subscribe()
        {
            SubscribeIfNot();
        }

        public void Unsubscribe()
        {
            UnsubscribeIfNot();
        }

        private void SubscribeIfNot()
        {
            if (_subscribed)
            {
                return;
            }

            SubscribeImpl();
            // Set only after SubscribeImpl returns, so if it throws the topic stays unsubscribed
            // and a later Subscribe tries again.
            _subscribed = true;
        }

        private void UnsubscribeIfNot()
        {
            if (!_subscribed)
            {
                return;
            }

            UnsubscribeImpl();
            _subscribed = false;
        }

        public event EventHandler<TopicValueChangedEventArgs> ValueChanged;

        private void OnValueChanged(TopicValueChangedEventArgs args)
        {
            EventHelper.Raise(ValueChanged, this, args);
        }

        public TopicValue<T> TypedValue
        {
            get { return _value; }
            set
            {
                // Uses TopicValue value equality, so assigning an equal value raises no event.
                if (_value == value) return;
                _value = value;
                OnValueChanged(new TopicValueChangedEventArgs(TopicId, value));
            }
        }
    }
}
