/*
 * Names the operation a calendar update process runs, sync or reset, and the stages it reports.
 * Errored is below zero, and Invalid is the zero default.
 */
namespace BelreVo.Chronos.Services.Sync
{
    public enum CalendarUpdateProcessOperation
    {
        Invalid = 0,
        Sync,
        Reset
    }

    public enum CalendarUpdateProcessStage
    {
        Errored = -1,
        Invalid = 0,
        AwaitingInit,
        FetchingData,
        AwaitingIdleForFetchExisting,
        FetchingExisting,
        BuildActionList,
        AwaitingIdleForProcessActionList,
        ProcessActionList,
        Cancelled,
        Completed
    }
}
