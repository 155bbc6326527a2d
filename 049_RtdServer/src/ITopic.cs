/*
 * A spreadsheet topic with an id and a current value. It is subscribed and unsubscribed explicitly
 * and raises ValueChanged on updates.
 */
using System;

namespace RtdServer
{
    public interface ITopic
    {
        long TopicId { get; }
        ITopicValue Value { get; }
        string RtpFormula { get; set; }
        string Ticker { get; set; }

        void Subscribe();
        void Unsubscribe();
        event EventHandler<TopicValueChangedEventArgs> ValueChanged;
    }
}
