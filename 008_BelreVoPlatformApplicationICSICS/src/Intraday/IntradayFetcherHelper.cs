/*
 * Builds the time-and-sales and snapshot requests an intraday request needs, then turns their
 * answers back into one response keyed by field name. When time sales are needed,
 * InjectTimeSalesOrSnapshotRequests queues one time-sales request per field not flagged
 * FailBackToSnapshot, plus the context's snapshot request. GenerateRawIntradayResponse later
 * rebuilds requests from the same ticker, time zone, frequency and range to read the answers back
 * out of the same groups. Flagged fields come from the snapshot instead, and each snapshot value
 * is repeated once per timestamp so it lines up with the time-sales columns.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Linq.Expressions;
using System.Diagnostics.Contracts;
using BelreVo.Interop.EvdaRex;
using BelreVo.Interop.FDSSettingsDLL;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.TickerMetadata;
using BelreVo.Platform.Application.ICS.Utilities;
using BelreVo.Interop.BelreVo_API;

namespace BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.Intraday
{
    static class IntradayFetcherHelper
    {
        /// <summary>
        /// Every time-sales request here is built through this method, so a queued request and the
        /// one rebuilt later to look up its answer get the same field substitution and time
        /// conversion.
        /// </summary>
        public static TimeSalesRequest GenerateTimeSalesRequest(String ticker, TimeZoneWrapper timezone, IntradayFrequency freq, String field,
            IntradayDateTime st, IntradayDateTime et)
        {
            Contract.Requires(!String.IsNullOrEmpty(ticker));
            Contract.Requires(!String.IsNullOrEmpty(field));
            Contract.Requires(timezone != null);
            Contract.Requires(freq != null);
            Contract.Requires(st != null);
            Contract.Requires(et != null);

            string fieldToUse = field;
            // LAST_DATE_TIME_1 is sent as-is only for AllTicks; for a binned frequency such as 5
            // minutes the request asks for LAST_DATE_TSTAMP, while callers still store the answer
            // under LAST_DATE_TIME_1.
            if (field == "LAST_DATE_TIME_1" && freq.Unit != IntradayFrequencyUnit.AllTicks)
            {
                fieldToUse = "LAST_DATE_TSTAMP";
            }
            return new TimeSalesRequest(ticker, timezone, freq, fieldToUse, st.TimeSalesDateTime, et.TimeSalesDateTime);
        }

        public static IEnumerable<DateTimeFieldDataPair> GenerateDataPairList(IEnumerable<DateTime> dateTime, IEnumerable<ResultData> fieldData)
        {
            Contract.Requires(dateTime != null);
            Contract.Requires(fieldData != null);

            // Zip pairs items by position and stops at the shorter input, so 3 timestamps and 2
            // values give 2 pairs and the third timestamp is dropped. Each timestamp entry is
            // built from the value's own ResultData through WithType, given the raw DateTime. The
            // result is lazy and is recomputed on each enumeration.
            return dateTime.Zip(fieldData, (x, y) => new DateTimeFieldDataPair(y.WithType<DateTime>(x), y));
        }

        public static IEnumerable<DateTimeFieldDataPair> GenerateDataPairList(IEnumerable<ResultData> dateTime, IEnumerable<ResultData> fieldData)
        {
            Contract.Requires(dateTime != null);
            Contract.Requires(fieldData != null);

            // Same positional pairing, for timestamps that already arrive as ResultData; each one
            // is converted with WithType<DateTime>().
            return dateTime.Zip(fieldData, (x, y) => new DateTimeFieldDataPair(x.WithType<DateTime>(), y));
        }

        public static void InjectTimeSalesOrSnapshotRequests(RequestExecutionContext rec, InternalExecutionGroup groups)
        {
            Contract.Requires(rec != null);
            Contract.Requires(groups != null);

            IntradayRequest ir = rec.Request;
            TickerMetadata.TickerMetadata tm = rec.TickerMetadata;

            // A request that needs no time sales queues nothing, not even its snapshot request.
            if (!ir.NeedsTimeSalesRequest)
            {
                return;
            }
            foreach (IntradayFieldInfo ifi in ir.Fields)
            {
                // Flagged fields get no time-sales request;
                // GenerateSnapshotRequestFromIntradayRequest uses this same flag to choose the
                // fields of a snapshot request.
                if (!Fetcher_Globals.GetFieldMetaInfo(ifi.TimeSalesField).TimeSalesMetaInfo.FailBackToSnapshot)
                {
                    TimeSalesRequest req = GenerateTimeSalesRequest(ir.Ticker, tm.ExchangeTimeZone, ir.Frequency, ifi.TimeSalesField, ir.StartTime, ir.EndTime);
                    groups.TimeSalesGroup.AddRequest(req);
                }
            }

            // The snapshot request is added at the end, after all time sales requests.
            groups.SnapshotGroup.AddRequest(rec.SnapshotRequest);
        }

        public static IntradayResponse GenerateRawIntradayResponse(RequestExecutionContext rec, InternalExecutionGroup ieg)
        {
            Contract.Requires(rec != null);
            Contract.Requires(ieg != null);

            IntradayResponse ir = new IntradayResponse();
            IntradayRequest req = rec.Request;
            RTSnapshotRequest snapshotReq = rec.SnapshotRequest;
            TickerMetadata.TickerMetadata tm = rec.TickerMetadata;
            IEnumerable<ResultData> lastDateTimeData;

            // First get time request
            {
                // LAST_DATE_TIME_1 and LAST_1 are fetched whether or not req.Fields lists them.
                // This date-time column is kept because every snapshot field is later sized to it.
                TimeSalesRequest timeSalesReq = GenerateTimeSalesRequest(req.Ticker, tm.ExchangeTimeZone, req.Frequency, "LAST_DATE_TIME_1",
                    req.StartTime, req.EndTime);
                lastDateTimeData = ieg.TimeSalesGroup.GetResponse(timeSalesReq).ResponseData;
                ir.SetResponse("LAST_DATE_TIME_1", lastDateTimeData);
            }

            // Next get LAST_1
            {
                TimeSalesRequest timeSalesReq = GenerateTimeSalesRequest(req.Ticker, tm.ExchangeTimeZone, req.Frequency, "LAST_1", req.StartTime,
                    req.EndTime);
                var data = ieg.TimeSalesGroup.GetResponse(timeSalesReq).ResponseData;
                ir.SetResponse("LAST_1", data);
            }

            // Now get the rest of the data.
            foreach (IntradayFieldInfo ifi in req.Fields)
            {
                // Both columns were set above; skipping them avoids fetching and setting them
                // twice.
                if (ifi.TimeSalesField == "LAST_DATE_TIME_1" || ifi.TimeSalesField == "LAST_1")
                {
                    continue;
                }

                if (!Fetcher_Globals.GetFieldMetaInfo(ifi.TimeSalesField).TimeSalesMetaInfo.FailBackToSnapshot)
                {
                    TimeSalesRequest timeSalesReq = GenerateTimeSalesRequest(req.Ticker, tm.ExchangeTimeZone, req.Frequency, ifi.TimeSalesField, req.StartTime,
                        req.EndTime);
                    var data = ieg.TimeSalesGroup.GetResponse(timeSalesReq).ResponseData;
                    ir.SetResponse(ifi.TimeSalesField, data);
                }
            }

            // Fetch and Handle the snapshot.
            RTResult ssFetched = ieg.SnapshotGroup.GetResponseByRequestOrDefault(snapshotReq);
            // A missing (null) or errored snapshot answer leaves the snapshot fields out of the
            // response entirely, rather than filled with NA.
            if (ssFetched != null)
            {
                if (!ssFetched.Error)
                {
                    foreach (string field in snapshotReq.Request.Fieldnames)
                    {
                        IEnumerable<ResultData> rd = ssFetched.GetResultsOf(field);
                        // Only the latest snapshot value is kept, and an empty result gives
                        // NA.Val; for example, results 10, 11, 12 give 12.
                        IComparable ssD = rd.Any() ? rd.Last().Value : (IComparable)NA.Val;
                        // The one value is copied onto every timestamp: 4 date-time entries give 4
                        // entries of ssD, each built through With from its timestamp entry.
                        var res = lastDateTimeData.Select(x => x.With(ssD));
                        ir.SetResponse(field, res);
                    }
                }
            }
            return ir;
        }

        public static RTResult GenerateRawRealTimeResponse(RequestExecutionContext rec, RealTime.SnapshotGroup ssGroup,
            RTResult originalResult)
        {
            Contract.Requires(rec != null);
            Contract.Requires(ssGroup != null);
            Contract.Requires(originalResult != null);

            RTResult resultToReturn = new RTResult(new Dictionary<FIDS, IEnumerable<ResultData>>(),
                false, originalResult.ContainsSnapshotMessageResults);
            IntradayRequest req = rec.Request;
            RTSnapshotRequest snapshotReq = rec.SnapshotRequest;

            // The number of LAST_1 entries sets how many times each snapshot value is repeated
            // below.
            var lastdt = originalResult.GetResultsOf("LAST_1");

            foreach (IntradayFieldInfo ifi in req.Fields)
            {
                String field = ifi.RealTimeField;
                if (!Fetcher_Globals.GetFieldMetaInfo(field).TimeSalesMetaInfo.FailBackToSnapshot)
                {
                    // Non-flagged fields are copied straight from originalResult; flagged ones are
                    // filled from the snapshot after this loop.
                    resultToReturn.SetResult(field, originalResult.GetResultsOf(field));
                }
            }

            // Fetch and Handle the snapshot.
            RTResult ssFetched = ssGroup.GetResponseByRequestOrDefault(snapshotReq);
            if (ssFetched != null)
            {
                if (!ssFetched.Error)
                {
                    foreach (string field in snapshotReq.Request.Fieldnames)
                    {
                        IEnumerable<ResultData> rd = ssFetched.GetResultsOf(field);
                        IComparable ssD = rd.Any() ? rd.Last().Value : (IComparable)NA.Val;
                        var res = lastdt.Select(x => x.With(ssD));
                        resultToReturn.SetResult(field, res);
                    }
                }
            }
            return resultToReturn;
        }

        public static RTSnapshotRequest GenerateSnapshotRequestFromIntradayRequest(IntradayRequest request)
        {
            // A set, so a field listed twice is requested once; with no flagged fields the request
            // carries an empty field set.
            HashSet<String> inputFields = new HashSet<string>();
            foreach (IntradayFieldInfo ifi in request.Fields)
            {
                String field = ifi.TimeSalesField;
                if (Fetcher_Globals.GetFieldMetaInfo(field).TimeSalesMetaInfo.FailBackToSnapshot)
                {
                    inputFields.Add(field);
                }
            }

            return new RTSnapshotRequest(new RTRequest(request.Ticker, inputFields));
        }
    }
}
