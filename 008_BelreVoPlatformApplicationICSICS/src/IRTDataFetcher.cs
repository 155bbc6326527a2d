/*
 * Contract for a real-time fetcher. AddRequest registers a request with a callback taking an
 * RTResult and an Action, and returns a bool plus an integer tag. CancelRequest takes an app-side
 * tag. Further members request snapshots, count requests per identifier, set off-hours, limits and
 * full-subscription defaults, and raise OneTimerTickCompleted.
 */
using System;
using System.Threading.Tasks;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.RealTime;

namespace BelreVo.Platform.Application.ICS.ICS_Data_Fetcher {
    public interface IRTDataFetcher {
        void SetIsOffHour(bool offHour);

        void RequestSnapshots(SnapshotGroup requests);

        bool AddRequest(RTRequest request, Action<RTResult, Action> call, out int appTag);

        bool CancelRequest(int appSideTag);

        int GetRequestCountForIdentifier(string id);

        event EventHandler<OneTimerTickCompletedEventArgs> OneTimerTickCompleted;

        void SetDefaultUpdateToFS(bool fs);

        void SetSubscriptionLimit(int limit);

        void TickObserverOpened();

        void TickObserverClosed();

        // Test use only. Empties internal queue of responses.
        Task FlushMessages();
    }
}
