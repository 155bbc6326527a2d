/*
 * Executes an FqlGroup with optional cancellation token, and sets a calendar.
 */
using System.Threading;

namespace BelreVo.Platform.Application.ICS.ICS_Data_Fetcher {
    public interface IHistoricalFetcher {
        void Execute(FqlGroup fqlRequests, CancellationToken cancellationToken = default);
        void SetCalendar(string calendar);
    }
}
