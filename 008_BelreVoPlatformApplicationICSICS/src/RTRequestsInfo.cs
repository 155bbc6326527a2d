#region

using System;
using System.Collections.Generic;
using System.Linq;
using BelreVo.Interop.EvdaRex;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.FdfApiWrapper;
using AppContracts = System.Diagnostics.Contracts;

#endregion

namespace BelreVo.Platform.Application.ICS.ICS_Data_Fetcher
{
    /// <summary>
    ///     Request info of RT request maintainer.
    ///     This object maintain RealTime requests that have same ticker.
    ///     It stores fields that are needed on BinKey requests. As well as fields cache to facilitate new request for existing
    ///     ticker.
    /// </summary>
    internal class RTRequestsInfo
    {
        #region Public Methods

        public FdfRequest RequestInfo => _requestInfo;

        /// <summary>
        /// The reference count is the number of app requests, so a count of zero means no one is
        /// still listening.
        /// </summary>
        public int Reference => _appRequests.Count;

        public RTRequestsInfo(FdfRequest requestPair)
        {
            _requestInfo = requestPair;
            _appRequests = new Dictionary<int, RTAppRequest>();
            _resultCached = new Dictionary<FIDS, string>();
        }

        /// <summary>
        ///     Set message received from message handler.
        /// </summary>
        /// <param name="messageAdapter">message</param>
        /// <param name="preferOffHourFieldsIfIsOffHourMessage">prefer off hour fields for off hour messages</param>
        public void SetMessage(RealTime.RealTimeMessageAdapter messageAdapter,
            bool preferOffHourFieldsIfIsOffHourMessage)
        {
            AppContracts.Contract.Requires(messageAdapter != null);

            //Save New Message Data to Cache
            AddNewMessageToCache(messageAdapter);

            // Extra info is given to every request before any result is set, so date and time
            // requests already hold the offset and counterpart fields when they read the values.
            foreach (var request in _appRequests)
            {
                request.Value.SetExtraInfo(messageAdapter, preferOffHourFieldsIfIsOffHourMessage);
            }

            foreach (var request in _appRequests)
            {
                request.Value.SetResult(messageAdapter);
            }
        }

        private void AddNewMessageToCache(RealTime.RealTimeMessageAdapter messageAdapter)
        {
            foreach (var kvp in messageAdapter)
            {
                var fids = kvp.Key;
                var resultString = kvp.Value;
                // The cache keeps the newest value of each field; a field absent from a message
                // keeps its earlier value.
                _resultCached[fids] = resultString;
            }
        }

        /// <summary>
        ///     Add request.
        /// </summary>
        /// <param name="req">request</param>
        public void AddRequest(RTAppRequest req)
        {
            // Adding an id that is already present throws, because Dictionary.Add rejects
            // duplicates.
            _appRequests.Add(req.RequestId, req);

            //Newly added req need analyze any fields that are in cache.
            var fakeMessageFromCache =
                new RealTime.RealTimeMessageAdapter(_resultCached.ToDictionary(x => x.Key, x => x.Value));
            SetMessage(fakeMessageFromCache, false);
        }

        /// <summary>
        ///     Remove single request from our list.
        /// </summary>
        /// <param name="id">request id</param>
        /// <returns>successfully removed or not</returns>
        public bool RemoveRequest(int id) => _appRequests.Remove(id);

        public IEnumerable<Tuple<RTResult, Action<RTResult, Action>>> GetInitialErrorResults()
            => _appRequests.Select(x => x.Value.GetInitialErrorResult());

        public IEnumerable<Tuple<RTResult, Action<RTResult, Action>>> GetResultDataAndCallBackTuple()
            => _appRequests.Select(x => x.Value.GetResult());

        public bool ContainsResultsNeedToPushBack() => _appRequests.Any(x => x.Value.ContainsResultsNeedToPushBack());

        #endregion

        #region private members

        /// <summary>
        ///     The information about the request needs to be updated from id connection.
        ///     Usually use when central manager needs to update id connection.
        /// </summary>
        private readonly FdfRequest _requestInfo;

        /// <summary>
        ///     App requests of under same ticker.
        /// </summary>
        private readonly Dictionary<int, RTAppRequest> _appRequests;

        /// <summary>
        ///     Store cached message.
        /// </summary>
        private readonly Dictionary<FIDS, string> _resultCached;

        #endregion
    }
}
