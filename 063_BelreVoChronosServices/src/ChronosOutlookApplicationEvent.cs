/*
 * Outlook event groups the monitor service toggles with SetNotify.
 */
namespace BelreVo.Chronos.Services
{
    public enum ChronosOutlookApplicationEvent
    {
        ExplorerEvents = 1,
        InspectorEvents = 2,
        FolderSyncCompletion = 4
    }
}
