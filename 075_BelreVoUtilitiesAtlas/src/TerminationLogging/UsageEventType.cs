/*
 * Tells a matched crash apart from a plain termination. Its ToString name is sent as the usage
 * event name.
 */
namespace BelreVo.Utilities.Atlas.TerminationLogging
{
    public enum UsageEventType
    {
        OfficeAppCrash,
        OfficeAppTerminate,
    }
}
