/*
 * Names the component that produced a termination log. Its name is written as the generatedBy
 * property.
 */
namespace BelreVo.Utilities.Atlas.TerminationLogging
{
    public enum LogGenerationSource
    {
        TerminationLogger,
        EventLogListener
    }
}
