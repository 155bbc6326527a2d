/*
 * This is an immutable status built only through three factories: subscribed, not subscribed, or
 * not subscribed with a fault reason. ToString renders the state together with any reason.
 */
namespace BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.RealTime
{
    /// <summary>
    /// Whether an intraday request holds a live real-time subscription, and why not when it failed.
    /// </summary>
    public sealed class RealTimeRequestStatus
    {
        private readonly string _faultReason;

        public bool IsSubscribed { get; }

        private RealTimeRequestStatus(bool isSubscribed, string faultReason)
        {
            IsSubscribed = isSubscribed;
            // The reason is never null, because the factories pass an empty string or replace a
            // null reason with one.
            _faultReason = faultReason;
        }

        public static RealTimeRequestStatus CreateNotSubscribedStatus()
        {
            return new RealTimeRequestStatus(false, string.Empty);
        }

        public static RealTimeRequestStatus CreateSubscribedStatus()
        {
            return new RealTimeRequestStatus(true, string.Empty);
        }

        public static RealTimeRequestStatus CreateSubscribeFaultedStatus(string reason)
        {
            return new RealTimeRequestStatus(false, reason ?? string.Empty);
        }

        public override string ToString()
        {
            // For example, a fault reason "timeout" gives "Not subscribed timeout", and a plain
            // not-subscribed status gives "Not subscribed " with a trailing space.
            return IsSubscribed ? "Subscribed" : "Not subscribed " + _faultReason;
        }
    }
}
