/*
 * Tracks one real-time request for a set of fields by building one per-field request object for
 * each distinct field id, chosen by the field type that the fids info service reports. Incoming
 * messages go through SetExtraInfo and SetResult, which hand the message adapter to every field
 * request. GetResult then gathers each field's result list into an RTResult paired with the stored
 * callback. When results are not ready or empty, it instead returns an empty result with a
 * do-nothing callback. Date and time requests are also kept in their own lists, so their off-hour
 * choice is settled first and then applied to the other fields.
 */
namespace BelreVo.Platform.Application.ICS.ICS_Data_Fetcher
{
    using ICS_Data_Fetcher.FdfApiWrapper;
    using ICS_Data_Fetcher.RealTime;
    using BelreVo.Interop.EvdaRex;
    using System;
    using System.Collections.Generic;
    using System.Diagnostics.Contracts;
    using System.Linq;

    internal class RTAppRequest
    {
        #region Fields

        private readonly FdfRequest _requestInfo;
        private readonly Action<RTResult, Action> _callback;
        /// <summary>
        /// Holds one request per field id; repeated ids in the constructor input are skipped, so
        /// the first occurrence wins.
        /// </summary>
        private readonly IDictionary<FIDS, IRTFieldRequest> _fidRequests;
        /// <summary>
        /// Date and time requests also sit in _fidRequests; these two lists only let SetExtraInfo
        /// handle them ahead of the rest.
        /// </summary>
        private readonly List<RTDateTimeFieldRequest> _dateRequests;
        private readonly List<RTDateTimeFieldRequest> _timeRequests;
        private readonly int _requestId;

        /// <summary>
        /// Overwritten by every SetResult call and copied into the RTResult built by GetResult.
        /// </summary>
        private bool _isResultDerivedFromSnapshotMessage;

        #endregion

        #region Properties

        public FdfRequest RequestInfo => _requestInfo;

        public int RequestId => _requestId;

        public bool IsResultDerivedFromSnapshotMessage => _isResultDerivedFromSnapshotMessage;

        #endregion

        #region Constructor

        /// <summary>
        /// callback may be null; GetInitialErrorResult and GetResult return it unchanged.
        /// </summary>
        public RTAppRequest(FidsInfoServiceWrapper fidsInfoService,
            FdfRequest requestInfo, IEnumerable<FIDS> fids, int requestId = 0, Action<RTResult, Action> callback = null)
        {
            _requestInfo = requestInfo;
            _requestId = requestId;
            _callback = callback;
            _fidRequests = new Dictionary<FIDS, IRTFieldRequest>();
            _dateRequests = new List<RTDateTimeFieldRequest>();
            _timeRequests = new List<RTDateTimeFieldRequest>();

            foreach (var fid in fids)
            {
                if (_fidRequests.ContainsKey(fid))
                {
                    continue;
                }

                // Decimal fields yield double results and price fields get their own class. Date
                // and time share RTDateTimeFieldRequest but go to separate lists, and any other
                // type is read as a string.
                var fidType = fidsInfoService.GetFieldType(fid);
                switch (fidType)
                {
                    case FieldType.RT_DecimalType:
                        _fidRequests.Add(fid, new RTFieldRequest<double>(fid, fidType));
                        break;
                    case FieldType.RT_PriceType:
                        _fidRequests.Add(fid, new RTPriceFieldRequest(fid, fidType));
                        break;
                    case FieldType.RT_TimeType:
                        var rtTimeFieldRequest = new RTDateTimeFieldRequest(fid, fidType);
                        _fidRequests.Add(fid, rtTimeFieldRequest);
                        _timeRequests.Add(rtTimeFieldRequest);
                        break;
                    case FieldType.RT_DateType:
                        var rtDateFieldRequest = new RTDateTimeFieldRequest(fid, fidType);
                        _fidRequests.Add(fid, rtDateFieldRequest);
                        _dateRequests.Add(rtDateFieldRequest);
                        break;
                    default:
                        _fidRequests.Add(fid, new RTFieldRequest<string>(fid, fidType));
                        break;
                }
            }
        }

        #endregion

        #region Methods Public

        public void SetExtraInfo(RealTimeMessageAdapter messageAdapter, bool preferOffHourFieldsIfIsOffHourMessage)
        {
            // Works on a copy so date and time fields can be removed, leaving only the other
            // fields for the last loop; _fidRequests itself is not changed.
            var reducedFidRequests = new Dictionary<FIDS, IRTFieldRequest>(_fidRequests);

            // All date and time fields in the same apps should have the same behavior for off-hour fields.
            bool? isUsingOffHourField = null;
            // The first date request, or the first time request if there are no dates, uses the
            // caller's preference. Its resulting IsUsingOffHourField is then forced on every later
            // date and time request. For example, a preference of true whose first request reports
            // false gives false to all the rest.
            foreach (var rtDateFieldRequest in _dateRequests)
            {
                rtDateFieldRequest.SetExtraInfo(messageAdapter,
                    isUsingOffHourField ?? preferOffHourFieldsIfIsOffHourMessage);

                if (isUsingOffHourField == null)
                {
                    isUsingOffHourField = rtDateFieldRequest.IsUsingOffHourField;
                }

                reducedFidRequests.Remove(rtDateFieldRequest.Fid);
            }

            foreach (var rtTimeFieldRequest in _timeRequests)
            {
                rtTimeFieldRequest.SetExtraInfo(messageAdapter,
                    isUsingOffHourField ?? preferOffHourFieldsIfIsOffHourMessage);

                if (isUsingOffHourField == null)
                {
                    isUsingOffHourField = rtTimeFieldRequest.IsUsingOffHourField;
                }

                reducedFidRequests.Remove(rtTimeFieldRequest.Fid);
            }

            // Other fields follow the settled choice, or false when the request has no date or
            // time fields.
            foreach (var keyValue in reducedFidRequests)
            {
                keyValue.Value.SetExtraInfo(messageAdapter, isUsingOffHourField ?? false);
            }
        }

        public void SetResult(RealTimeMessageAdapter messageAdapter)
        {
            Contract.Requires(messageAdapter != null);

            // Recorded before the readiness checks, so it updates even when the message is then
            // dropped.
            _isResultDerivedFromSnapshotMessage = messageAdapter.IsSnapshotMessage;

            // If any field still lacks its additional info, every cached result is cleared so no
            // partial set survives.
            if (!_fidRequests.All(x => x.Value.AllAdditionalInfoReady))
            {
                foreach (var keyValue in _fidRequests)
                {
                    keyValue.Value.ClearAllCachedResults();
                }

                return;
            }

            // A message carrying none of the requested fields leaves the cached results as they
            // are.
            if (_fidRequests.All(x => !messageAdapter.ContainsField(x.Key)))
            {
                return;
            }

            foreach (var fidRequest in _fidRequests)
            {
                fidRequest.Value.SetMessage(messageAdapter);
            }
        }

        /// <summary>
        /// Empty result but the real callback, unlike GetResult's not-ready path.
        /// </summary>
        public Tuple<RTResult, Action<RTResult, Action>> GetInitialErrorResult()
        {
            return new Tuple<RTResult, Action<RTResult, Action>>(
                new RTResult(), _callback);
        }

        public Tuple<RTResult, Action<RTResult, Action>> GetResult()
        {
            // The callback does nothing, so callers can invoke it the same way whether or not
            // there is data.
            var noOpCallback = new Tuple<RTResult, Action<RTResult, Action>>(
                new RTResult(), (a, b) => { });

            if (!ResultsReadyToBePassedBack())
            {
                return noOpCallback;
            }

            // -1 means no list has been seen yet. The first list sets the expected count, and
            // every other field must match it; for example, three rows for one field requires
            // three for each.
            var length = -1;
            var resultLists = new Dictionary<FIDS, IEnumerable<ResultData>>();
            foreach (var request in _fidRequests)
            {
                var resultList = request.Value.GetResultList();

                if (length == -1)
                {
                    length = resultList.Count;
                }

                Contract.Assert(resultList.Count == length);

                resultLists.Add(request.Key, resultList);
            }

            // Zero rows means nothing to report, so the no-op callback is returned.
            if (length == 0)
            {
                return noOpCallback;
            }

            return new Tuple<RTResult, Action<RTResult, Action>>(
                new RTResult(resultLists, false, _isResultDerivedFromSnapshotMessage), _callback);
        }

        /// <summary>
        /// True as soon as any single field has results waiting.
        /// </summary>
        public bool ContainsResultsNeedToPushBack()
        {
            return _fidRequests.Any(x => x.Value.ContainsResultsNeedToPushBack());
        }

        #endregion

        #region Private Method

        private bool ResultsReadyToBePassedBack()
        {
            return _fidRequests.All(x => x.Value.AllAdditionalInfoReady);
        }

        #endregion
    }
}
