/*
 * Internal contract for one real-time field request. It takes messages and extra info from a
 * RealTimeMessageAdapter, holds cached ResultData, tracks additional requests, and reports whether
 * any results need pushing back.
 */
using System.Collections.Generic;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.RealTime;

namespace BelreVo.Platform.Application.ICS.ICS_Data_Fetcher {
    internal interface IRTFieldRequest {
        void ClearAllCachedResults();

        void SetMessage(RealTimeMessageAdapter messageAdapter);

        void SetExtraInfo(RealTimeMessageAdapter messageAdapter, bool preferOffHourFieldsIfIsOffHourMessage);

        IList<ResultData> GetResultList();

        bool AllAdditionalInfoReady { get; }

        void CancelAdditionalRequestsNeeded();

        bool ContainsResultsNeedToPushBack();
    }
};
