/*
 * Topic with a fixed value that never subscribes; constructing one also sets the shared fallback
 * text Constants.NaValue.
 */
namespace RtdServer
{
    public class NaTopic : AbstractTopic<string>
    {
        public NaTopic(long topicid, string naString) : base(topicid)
        {
            TypedValue = new TopicValue<string>(naString);
            Constants.NaValue = naString;
        }

	    protected override void SubscribeImpl()
	    {
	    }

	    protected override void UnsubscribeImpl()
	    {
	    }
    }
}
