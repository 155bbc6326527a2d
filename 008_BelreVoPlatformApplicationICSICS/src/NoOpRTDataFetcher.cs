/*
 * Implements IRTDataFetcher without any real connection: it reports that it is connected, that
 * every setup and cancel succeeded, and that no requests exist for any identifier, and it ignores
 * configuration calls. Requests get NA values instead of live data. Snapshot requests have NaData
 * written for every field. Subscriptions get an immediate callback only when the request asks for
 * PRICE_CURRENCY alone; any other request is accepted but never answered.
 */
using System;
using System.Diagnostics.Contracts;
using System.Linq;
using System.Threading.Tasks;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Core.Collections;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.RealTime;
using JetBrains.Annotations;

namespace BelreVo.Platform.Application.ICS.ICS_Data_Fetcher
{
    public class NoOpRTDataFetcher : IRTDataFetcher
    {
        #region IRTDataFetcher

        public event EventHandler<OneTimerTickCompletedEventArgs> OneTimerTickCompleted;

        public bool Is_Connected => true;

        public void SetIsOffHour(bool offhour)
        {
        }

        public void SetDefaultUpdateToFS(bool fs)
        {
        }

        public void SetSubscriptionLimit(int limit)
        {
        }

        private void RaiseOneTimerTickCompleted()
        {
            OneTimerTickCompleted?.Invoke(this, new OneTimerTickCompletedEventArgs());
        }

        public bool SetupConnection()
        {
            return true;
        }

        public void TickObserverOpened()
        {
        }

        public void TickObserverClosed()
        {
        }

        public bool AddRequest(RTRequest request, Action<RTResult, Action> call, out int appTag)
        {
            Contract.Requires(request != null);
            Contract.Requires(call != null);

            // Only a request whose single field is PRICE_CURRENCY is answered. It is answered
            // synchronously, with an NA result, before AddRequest returns; requests that include
            // other fields get no callback at all.
            if (request.Fieldnames.Contains("PRICE_CURRENCY") && request.Fieldnames.Count == 1)
            {
                var rt = new RTResult(new System.Collections.Generic.Dictionary<BelreVo.Interop.EvdaRex.FIDS, System.Collections.Generic.IEnumerable<ResultData>>(), false, false);
                rt.SetResult("PRICE_CURRENCY", new System.Collections.Generic.List<ResultData>() { ResultData.NaData });
                // The second argument is an empty action, so the callee has nothing to run through
                // it.
                call(rt, () => { });
            }

            // The same tag is returned for every request, and CancelRequest accepts any tag.
            appTag = -1;
            return true;
        }

        public bool CancelRequest(int appSideTag)
        {
            return true;
        }

        public int GetRequestCountForIdentifier(string id)
        {
            Contract.Requires(id != null);
            return 0;
        }

        public void Disconnect()
        {
        }

        [NotNull]
        public Task FlushMessages()
        {
            Contract.Ensures(Contract.Result<Task>() != null);
            return Tasks.NoOp;
        }

        public void RequestSnapshots(SnapshotGroup requests)
        {
            Contract.Requires(requests != null);

            // ToList reads all requests into a list before the first Set call writes a result back
            // into the group.
            foreach (var request in requests.GetAllRequests().ToList())
            {
                var result = new RTResult();
                foreach (var field in request.Request.Fieldnames)
                {
                    // Every requested field gets a single NaData value, so callers see NA rather
                    // than a missing field.
                    result.SetResult(field, SingletonEnumerable.Create(ResultData.NaData));
                }
                requests.Set(request, result);
            }

        }

        #endregion
    }
}
