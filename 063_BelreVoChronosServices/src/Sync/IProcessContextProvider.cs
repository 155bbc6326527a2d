/*
 * Gives a sync process the Outlook wrapper, Office app information, schedulers for UI and non-UI
 * tasks, and its cancellation token source.
 */
using BelreVo.Utilities.Office;
using System.Threading;
using System.Threading.Tasks;

namespace BelreVo.Chronos.Services.Sync
{
    public interface IProcessContextProvider
    {
        ChronosOutlookApplication Application { get; }
        OfficeAppInfo AppInfo { get; }
        TaskScheduler NonUiTaskScheduler { get; }
        TaskScheduler UiTaskScheduler { get; }
        CancellationTokenSource ProcessCancellationTokenSource { get; }
    }
}
