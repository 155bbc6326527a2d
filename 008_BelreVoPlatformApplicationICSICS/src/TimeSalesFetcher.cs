/*
 * Turns a group of caller requests into one server query per distinct ticker, interval and time
 * window, then hands each caller its own column of results. ExecuteAsync folds the requests into
 * one field set per TimeSalesRequestKey and starts one task per key. Each task queries the server
 * wrapper, or builds an all-NA reply for an unknown zone. Each reply goes into a shared
 * TimeSalesInternalResponse, which splits the rows into per-field ResultData lists and adds
 * derived date-time columns. When every task has ended, each TimeSalesResponse in the group is
 * filled from those lists.
 */
namespace BelreVo.Platform.Application.ICS.ICS_Data_Fetcher
{
    using System;
    using System.Collections.Generic;
    using System.Diagnostics.Contracts;
    using System.Linq;
    using System.Threading.Tasks;

    using Core;
    using Core.Registry;
    using Extensions.DateTimeExtensions;
    using BelreVo.Interop.EvdaRex;
    using Utilities;

    using FieldMap = System.Collections.Generic.Dictionary<string, int>;
    using TimeSalesResults = System.Collections.Concurrent.ConcurrentDictionary<TimeSalesRequestKey, System.Collections.Generic.Dictionary<string, System.Collections.Generic.List<ResultData>>>;

    /// <summary>
    /// Its only state besides the server wrapper is the off-hour flag that goes into every service
    /// request.
    /// </summary>
    public class TimeSalesFetcher : ITimeSalesFetcher
    {
        private readonly ITimeSalesServerWrapper _timeSalesServerWrapper;

        /// <summary>
        /// Read inside each fetch task, so set it through SetIsOffHour before ExecuteAsync; a
        /// change during a run could reach only some keys.
        /// </summary>
        public bool IsOffHour { get; private set; }

        public TimeSalesFetcher(ITimeSalesServerWrapper wrapper)
        {
            Contract.Requires(wrapper != null);
            _timeSalesServerWrapper = wrapper;
        }

        public void SetIsOffHour(bool isOffHour)
        {
            IsOffHour = isOffHour;
        }

        /// <summary>
        /// The returned task ends after the continuation below has filled every response; until
        /// then each TimeSalesResponse still holds the empty sequence it was created with.
        /// </summary>
        public Task ExecuteAsync(TimeSalesGroup tsRequests)
        {
            Contract.Requires(tsRequests != null);

            // Requests differing only in field or zone merge. For example, fields A and B on the
            // same ticker and window become one key whose set holds A, B, IS_OFF_HOUR and the
            // NeededForAllRequests fields.
            var internalRequests = new TimeSalesInternalRequests();
            foreach(var req in tsRequests.GetAllRequests())
            {
                internalRequests.AddRequest(req.Key);
            }

            var internalResults = new TimeSalesInternalResponse();

            var fetchers = new List<Task>();

            foreach(var request in internalRequests.Requests)
            {
                var originalReq = request;
                var task = FetcherTaskExtension.Run(() =>
                {
                    TimeSalesServiceResponse serviceResponse;
                    // The key's whole field set becomes the service request's field list, so the
                    // server is asked once per key.
                    var serviceReq = new TimeSalesServiceRequest(originalReq.Key, IsOffHour, originalReq.Value);
                    // A key with an unknown zone never reaches the server and is not recorded in
                    // ServiceRequestResponse. Key equality ignores zone, so this is the zone of
                    // the first request stored for the key.
                    if (!originalReq.Key.TimeZone.Equals(TimeZoneWrapper.UnknownTimeZone)) 
                    {
                        serviceResponse = _timeSalesServerWrapper.GetTimeSalesResponse(serviceReq);
                        // Parallel tasks write this map, hence the concurrent dictionary.
                        // TimeSalesServiceRequest does not override Equals, so each entry is keyed
                        // by its own request object.
                        tsRequests.ServiceRequestResponse.AddIfKeyIsMissing(serviceReq, serviceResponse);
                    } 
                    else 
                    {
                        serviceResponse = TimeSalesServiceResponse.GetEmptyResponse(serviceReq);
                    }

                    // Keys come from a dictionary and so appear once, which keeps AddResult's
                    // no-duplicate assertion true.
                    internalResults.AddResult(originalReq.Key, serviceResponse);
                });

                fetchers.Add(task);
            }

            return FetcherTaskExtension.FetcherContinueWith(Tasks.WhenAll(fetchers.ToArray()), x =>
            {
                // Maps each request back to its key and field through GetResult, which throws when
                // either has no list.
                foreach (var req in tsRequests.GetAllRequests())
                {
                    req.Value.SetResponse(internalResults.GetResult(req.Key));
                }
                tsRequests.IsFetched = true;
            });
        }
    }

    /// <summary>
    /// Bundles one field's time&amp;sales and intraday settings; all three are required non-null.
    /// </summary>
    internal class FieldMetainfo
    {
        public readonly string Field;
        public readonly FieldTimeSalesMetaInfo TimeSalesMetaInfo;
        public readonly FieldIntradayMetaInfo IntradayMetaInfo;

        public FieldMetainfo(string field, FieldTimeSalesMetaInfo timeSalesMetaInfo, FieldIntradayMetaInfo intradayMetaInfo)
        {
            Contract.Requires(field != null);
            Contract.Requires(timeSalesMetaInfo != null);
            Contract.Requires(intradayMetaInfo != null);

            this.Field = field;
            this.TimeSalesMetaInfo = timeSalesMetaInfo;
            this.IntradayMetaInfo = intradayMetaInfo;
        }

        // default field meta info
        // all the requests take this kind of request and result will be live
        // if query to the service, the fid is the same as the field
        public static FieldMetainfo GetDefaultFieldMeta(string field)
        {
            Contract.Requires(!string.IsNullOrEmpty(field));

            // The default is not forced into requests or responses, is allowed on the server and
            // has no snapshot fallback. It maps results to its own name, so GetResult reads the
            // list stored under the field itself.
            FieldMetainfo describer = new FieldMetainfo(
                field,
                new FieldTimeSalesMetaInfo(
                    neededForRequest: false,
                    neededForResponse: false,
                    invalidForServer: false,
                    failBackToSnapshot: false,
                    resultMapToField: field),
                new FieldIntradayMetaInfo(
                    neededForRequest: false,
                    needPrevCloseCurrConversion: false,
                    fieldMapToFid: Fetcher_Globals.GetFidFromField(field)));
            return describer;
        }
    }
    
    /// <summary>
    /// NeededForAllRequests seeds every new key's field set. InvalidForServer keeps a field out of
    /// the server list. NeededForAllResponses gives a field a list in every reply, and
    /// ResultMapToField names the list GetResult returns.
    /// </summary>
    internal class FieldTimeSalesMetaInfo
    {
        // wheter the field should be added into the field list when requesting the server for time&sales
        public readonly bool NeededForAllRequests;

        // wheter the field should be added to the results which is returned by the time&sales server
        public readonly bool NeededForAllResponses;

        // whether the component is invalid for the service, like LAST_DATE_TIME, LAST_DATE_TSTAMP
        public readonly bool InvalidForServer;

        // since we need snapshot for intraday close, if a certain component is not provided because of downgrading,
        // we need use snapshot to request
        public readonly bool FailBackToSnapshot;

        // some component, like LAST_DATE_TIME is derived from multiple single components including LAST_DATE_1 and LAST_TIME_1,
        public readonly string ResultMapToField;

        public FieldTimeSalesMetaInfo(bool neededForRequest, bool neededForResponse, bool invalidForServer, bool failBackToSnapshot, string resultMapToField)
        {
            Contract.Requires(resultMapToField != null);

            NeededForAllRequests = neededForRequest;
            NeededForAllResponses = neededForResponse;
            InvalidForServer = invalidForServer;
            FailBackToSnapshot = failBackToSnapshot;
            ResultMapToField = resultMapToField;
        }
    }

    internal class FieldIntradayMetaInfo
    {
        // wheter the field should be added into the field list when requesting the server for intraday
        public readonly bool NeededForAllRequests;

        // NOTE: assume the results of intraday return in the 'prev close' currency.  Not the default currency for the instrumet.  
        // Need to convert the 'prev close' currency into the instrument's default currency using the exchange rates from Reference Service
        public readonly bool NeedPreviousCloseCurrencyConversion;

        // what is the correspoding fid for the field
        public readonly FIDS FieldMapToFid;

        public FieldIntradayMetaInfo(bool neededForRequest, bool needPrevCloseCurrConversion, FIDS fieldMapToFid)
        {
            NeededForAllRequests = neededForRequest;
            NeedPreviousCloseCurrencyConversion = needPrevCloseCurrConversion;
            FieldMapToFid = fieldMapToFid;
        }
    }

    /// <summary>
    /// The response object is created on AddRequest and later filled in place, so one taken from
    /// GetResponse before the fetch shows the data afterwards. Every access to the map goes through
    /// _requestsLock.
    /// </summary>
    public class TimeSalesGroup : IDataRequestGroup
    {
        // key = request value = response
        private readonly Dictionary<TimeSalesRequest, TimeSalesResponse> _requests = new Dictionary<TimeSalesRequest, TimeSalesResponse>();
        // the response will be set during the culture query of Time&Sales server
        internal readonly System.Collections.Concurrent.ConcurrentDictionary<TimeSalesServiceRequest, TimeSalesServiceResponse> ServiceRequestResponse = new System.Collections.Concurrent.ConcurrentDictionary<TimeSalesServiceRequest, TimeSalesServiceResponse>();
        private readonly object _requestsLock;

        public bool CanUseCache { get; set; }

        // request has really been queried from time&sales server
        internal bool IsFetched { get; set; }

        public TimeSalesGroup()
        {
            CanUseCache = true;
            IsFetched = false;

            _requestsLock = new Object();
        }

        public IEnumerable<KeyValuePair<TimeSalesRequest, TimeSalesResponse>> GetAllRequests()
        {
            IEnumerable<KeyValuePair<TimeSalesRequest, TimeSalesResponse>> requests;
            lock (_requestsLock)
            {
                // Returns a copy made under the lock; requests added afterwards are not in it.
                requests = _requests.ToDictionary(x => x.Key, x => x.Value);
            }
            return requests;
        }

		public void AddRequest(TimeSalesRequest request)
		{
            Contract.Requires(request != null);

            lock (_requestsLock)
            {
                // An equal request already present keeps its first response object, so duplicates
                // share one response.
                if (!_requests.ContainsKey(request))
                {
                    _requests.Add(request, new TimeSalesResponse());
                }
            }
		}

        public TimeSalesResponse GetResponse(TimeSalesRequest request)
        {
            Contract.Requires(request != null);

            TimeSalesResponse response;
            lock (_requestsLock)
            {
                // The request must have been added first; otherwise the indexer throws
                // KeyNotFoundException.
                Contract.Assert(_requests.ContainsKey(request));
                response = _requests[request];
            }
            return response;
        }
    }

    internal class TimeSalesInternalRequests
    {
        // key is the request info, value is the list of components needed for time&sales query
        private readonly Dictionary<TimeSalesRequestKey, HashSet<string>> _requests;

        public IDictionary<TimeSalesRequestKey, HashSet<string>> Requests { get { return _requests; } }

        public TimeSalesInternalRequests()
        {
            _requests = new Dictionary<TimeSalesRequestKey, HashSet<string>>();
        }

        /// <summary>
        /// A new key's set is seeded with every NeededForAllRequests field. The requested field is
        /// then added unless it is InvalidForServer, and the HashSet drops repeats.
        /// </summary>
        private void AddRequest(TimeSalesRequestKey key, string field)
        {
            Contract.Requires(key != null);
            Contract.Requires(field != null);

            HashSet<string> fieldsHash;

            if(!_requests.TryGetValue(key, out fieldsHash))
            {
                fieldsHash = new HashSet<string>();
                _requests.Add(key, fieldsHash);
                foreach (var componentEntry in Fetcher_Globals.FieldsMetadata)
                {
                    if (componentEntry.Value.TimeSalesMetaInfo.NeededForAllRequests)
                    {
                        fieldsHash.Add(componentEntry.Key);
                    }
                }
            }

            if(!Fetcher_Globals.GetFieldMetaInfo(field).TimeSalesMetaInfo.InvalidForServer)
            {
                fieldsHash.Add(field);
            }
        }

        public void AddRequest(TimeSalesRequest request)
        {
            Contract.Requires(request != null);

            var internalRequest = new TimeSalesRequestKey(request.Ticker, request.TimeZone, request.Frequency, request.StartTime, request.EndTime);

            AddRequest(internalRequest, request.Field);
            // Requested on every key so each reply carries the per-row off-hour column that
            // AddResult reads.
            AddRequest(internalRequest, "IS_OFF_HOUR");
        }
    }

    /// <summary>
    /// Stores one ResultData list per field for each key, in a concurrent dictionary because
    /// replies arrive from parallel tasks. Each list gets one entry per row, so index i of any list
    /// belongs to row i.
    /// </summary>
    internal class TimeSalesInternalResponse
    {
        // KEY is request and the value's key is the field, the value's value is the single result
        private readonly TimeSalesResults _results;

        public TimeSalesInternalResponse()
        {
            _results = new TimeSalesResults();
        }

        public void AddResult(TimeSalesRequestKey key, TimeSalesServiceResponse response)
        {
            Contract.Requires(key != null);
            Contract.Requires(response != null);
            Contract.Assert(!_results.ContainsKey(key));

            // field is the key, single result is the value
            var data = new Dictionary<string, List<ResultData>>();
            // add fields for direct response
            foreach (var field in response.FieldNames)
            {
                // Only fields whose results map to their own name get a list; a field mapped
                // elsewhere is answered from that other list.
                if (Fetcher_Globals.GetFieldMetaInfo(field).TimeSalesMetaInfo.ResultMapToField == field)
                {
                    data.Add(field, new List<ResultData>());
                }
            }

            // These fields get a list even when the server did not return them; their values are
            // derived below.
            foreach (var componentEntry in Fetcher_Globals.FieldsMetadata)
            {
                var component = componentEntry.Value;
                if (component.TimeSalesMetaInfo.NeededForAllResponses)
                {
                    data.Add(componentEntry.Key, new List<ResultData>());
                }
            }

            // Stored before filling; the lists are filled in place below, and GetResult reads them
            // only after all tasks finish.
            _results.TryAdd(key, data);

            // no provided data, fill all results with na
            if (response.ErrorCode != 0 || response.Values == null || !response.Values.Any())
            {
                // An error code or no rows gives every list exactly one NA entry.
                foreach (var result in data)
                {
                    result.Value.Add(ResultData.NaData);
                }
            }
            else
            {
                // Maps column names to indexes. IS_OFF_HOUR, matched ignoring case, is kept aside
                // and never becomes a result column.
                var fieldsMap = new FieldMap();
                int? isOffHourIdx = null;
                for (int i = 0; i < response.FieldNames.Count; ++i)
                {
                    if (response.FieldNames[i].Equals("IS_OFF_HOUR", StringComparison.
                        InvariantCultureIgnoreCase))
                    {
                        isOffHourIdx = i;
                    }
                    else
                    {
                        fieldsMap.Add(response.FieldNames[i], i);
                    }
                }

                foreach (var oneBar in response.Values)
                {
                    var zone = key.TimeZone;
                    // The unknown zone counts as offset zero, since its GmtOffset would throw.
                    var timezoneOffset = zone.Equals(TimeZoneWrapper.UnknownTimeZone) ? TimeSpan.FromMilliseconds(0) : zone.GmtOffset;
                    // A row is off-hour only when the column exists and its value converts to the
                    // string "1".
                    var isOffHour = isOffHourIdx.HasValue && oneBar[isOffHourIdx.Value].Convert<string>() == "1";

                    foreach (var fieldEntry in fieldsMap)
                    {
                        var fieldInfo = Fetcher_Globals.GetFieldMetaInfo(fieldEntry.Key);
                        // Same self-mapping filter as above, so each write hits an existing list;
                        // a null cell becomes NA.
                        if (fieldInfo.Field == fieldInfo.TimeSalesMetaInfo.ResultMapToField)
                        {
                            var val = oneBar[fieldEntry.Value];
                            if (val != null)
                            {
                                data[fieldEntry.Key].Add(ResultData.Create(val, true, isOffHour));
                            }
                            else
                            {
                                data[fieldEntry.Key].Add(ResultData.NaData);
                            }
                        }
                    }

                    // use the returned times to calculate the icscomponents
                    var lastTimeIdx = fieldsMap["LAST_TIME_1"];
                    // LAST_TIME_1 and LAST_DATE_1 must be returned columns, or these lookups throw
                    // KeyNotFoundException.
                    var lastDateIdx = fieldsMap["LAST_DATE_1"];

                    var date = oneBar[lastDateIdx].Convert<int>();
                    var time = oneBar[lastTimeIdx].Convert<int>();
                    var dt = date.FromDateAndTime(time);

                    DateTime dataTime;
                    // dt uses the raw time. With the charting service, dataTime uses time * 1000,
                    // and NA stays NA.
                    if(RegistryAccessor.Instance.UseChartingService)
                    {
                        dataTime = date.FromDateAndTime(NA.Val == time ? (int)NA.Val : time * 1000);
                    } 
                    else 
                    {
                        // TSTAMP is required here, and dataTime uses timeStamp * 1000. A time of
                        // NA or 0 is replaced when the stamp exists: time 0 with stamp 93000 gives
                        // 93000000 before dt is rebuilt.
                        var tstampIdx = fieldsMap["TSTAMP"];
                        var timeStamp = oneBar[tstampIdx].Convert<int>();

                        if(NA.Val == time || 0 == time)
                        {
                            if(NA.Val != timeStamp)
                            {
                                time = timeStamp * 1000;
                            }
                        }
                        dt = date.FromDateAndTime(time);
                        dataTime = date.FromDateAndTime(timeStamp == NA.Val ? (int)NA.Val : timeStamp * 1000);
                    }
                    // Both values shift to UTC by the key zone's offset, zero for the unknown
                    // zone.
                    dt = Fetcher_Globals.ConvertToUtc(dt, timezoneOffset);
                    dataTime = Fetcher_Globals.ConvertToUtc(dataTime, timezoneOffset);

                    foreach (var componentEntry in Fetcher_Globals.FieldsMetadata)
                    {
                        var fieldInfo = componentEntry.Value;
                        if (fieldInfo.TimeSalesMetaInfo.NeededForAllResponses)
                        {
                            // LAST_DATE_TIME_1 receives dt, LAST_DATE_TSTAMP receives dataTime,
                            // and any other such field receives NA, keeping one entry per row.
                            if (fieldInfo.Field == "LAST_DATE_TIME_1")
                            {
                                data[componentEntry.Key].Add(ResultData.Create((object)dt, true, isOffHour));
                            }
                            else if (fieldInfo.Field == "LAST_DATE_TSTAMP")
                            {
                                data[componentEntry.Key].Add(ResultData.Create((object)dataTime, true, isOffHour));
                            }
                            else
                            {
                                data[componentEntry.Key].Add(ResultData<DateTime>.NaData);
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Rebuilds the key, translates the field through ResultMapToField and returns the stored
        /// list itself, so requests mapped to one field share a list. A missing key or field throws
        /// KeyNotFoundException.
        /// </summary>
        public IList<ResultData> GetResult(TimeSalesRequest request)
        {
            Contract.Requires(request != null);

            var key = new TimeSalesRequestKey(request.Ticker, request.TimeZone, request.Frequency, request.StartTime, request.EndTime);
            var field = request.Field;

            field = Fetcher_Globals.GetFieldMetaInfo(field).TimeSalesMetaInfo.ResultMapToField;

            return _results[key][field];
        }
    }
}
