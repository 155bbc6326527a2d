using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using BelreVo.Interop.DataService;
using BelreVo.Platform.Application.ICS.Core.Logging;
using BelreVo.Platform.Application.ICS.Core.Services;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.TimeSales;
using Newtonsoft.Json;

namespace BelreVo.Platform.Application.ICS.ICS_Data_Fetcher
{
    /// <summary>
    /// Wraps the charting service behind ITimeSalesServerWrapper for one ticker per request; rows
    /// come back newest first and are reversed before they are returned.
    /// </summary>
    public class ChartingServiceWrapper : ITimeSalesServerWrapper
    {
        /// <summary>
        /// The field separator used by the Charting Service
        /// </summary>
        private const string FieldSeparator = ",";

        /// <summary>
        /// Acceptable value for the 'OH' key - "1" to fetch off hour data"
        /// </summary>
        private const string IsOffHourKey = "OH";

        /// <summary>
        /// Key for passing the requested fields
        /// </summary>
        private const string FieldKey = "Fields";

        /// <summary>
        /// Key for passing the request start time (YYYYMMDD)
        /// </summary>
        private const string StartDateKey = "sd";

        /// <summary>
        /// Key for passing the request end time (YYYYMMDD)
        /// </summary>
        private const string EndDateKey = "ed";

        /// <summary>
        /// Key for passing the request start time (HHMMSS)
        /// </summary>
        private const string StartTimeKey = "st";

        /// <summary>
        /// Key for passing the request end time (HHMMSS)
        /// </summary>
        private const string EndTimeKey = "et";

        /// <summary>
        /// Key for specifying the reply format (JSON, Plaintext or CSV
        /// </summary>
        private const string Format = "Format";

        /// <summary>
        /// Charting service reply format keyword
        /// </summary>
        private const string Json = "json";

        /// <summary>
        /// Key for the maximum number of rows that should be sent back with every reply
        /// </summary>
        private const string FetchSize = "count";

        /// <summary>
        /// Rows are always sorted in descending order in Charting Service
        /// </summary>
        private const bool IsDataSortedInDescendingOrder = true;

        /// <summary>
        /// Maximum limit for the number of rows that will be returned by the Charting Service
        /// </summary>
        private const string FetchSizeLimit = "25000";

        /// <summary>
        /// Value passed in as the StartTime during offhour runs
        /// HHmmss format
        /// </summary>
        private const string BinStartTime = "000000";

        /// <summary>
        /// Value passed in as the EndTime during offhour runs
        /// HHmmss format
        /// </summary>
        private const string BinEndTime = "235959";

        /// <summary>
        /// Symbol key
        /// </summary>
        private const string Symbol = "sym";

        /// <summary>
        /// Bin Key
        /// </summary>
        private const string Bin = "bin";

        /// <summary>
        /// Field List Key
        /// </summary>
        private const string FieldList = "ds";

        /// <summary>
        /// Count Key
        /// </summary>
        private const string Count = "cnt";

        /// <summary>
        /// BinStyle Key
        /// </summary>
        private const string BinStyleKey = "bin_style";

        private readonly ILoggingService _loggingService;

        /// <summary>
        /// Instantiates a new TimeSalesFetchRequest and starts a Charting Service call with specified parameters
        /// Works with a single ticker at a time for Charting Service End Points
        /// </summary>
        /// <param name="loggingService">The logging manager to use for logging</param>
        public ChartingServiceWrapper(ILoggingService loggingService)
        {
            // The logger is used on every fetch to time the call, so it must be present when the
            // wrapper is built.
            Contract.Requires(loggingService != null);
            _loggingService = loggingService;
        }

        /// <summary>
        /// Generates the parameters to be passed in to ChartingService for fetching raw Time and Sales data
        /// </summary>
        /// <param name="tsRequest">The request to fetch time and sales data.</param>
        /// <returns>The parameters to be passed into Charting Service</returns>
        internal static IEnumerable<BelrevoApiWrapper.ThirdPipeRequestParameter>
            GetParametersForChartingService(TimeSalesServiceRequest tsRequest)
        {

            // Parameters go out in the order added, and the end date can be added twice when only
            // a start date is known.
            List<BelrevoApiWrapper.ThirdPipeRequestParameter> parameters =
                new List<BelrevoApiWrapper.ThirdPipeRequestParameter>();
            parameters.Add(new BelrevoApiWrapper.ThirdPipeRequestParameter(ParameterType_t.FDS_PARAM_TYPE_STRING,
                Format, Json));

            parameters.Add(new BelrevoApiWrapper.ThirdPipeRequestParameter(ParameterType_t.FDS_PARAM_TYPE_STRING,
                Symbol, tsRequest.Ticker));

            // Only the start_time binning style is used for Charting Service
            parameters.Add(new BelrevoApiWrapper.ThirdPipeRequestParameter(ParameterType_t.FDS_PARAM_TYPE_STRING,
                BinStyleKey, "start_time"));

            // The resolved interval id is prefixed with "PT", so an id of "5M" is sent as "PT5M".
            string bin = tsRequest.Interval.ResolvedId;
            parameters.Add(new BelrevoApiWrapper.ThirdPipeRequestParameter(ParameterType_t.FDS_PARAM_TYPE_STRING,
                Bin, $"PT{bin}"));

            parameters.Add(new BelrevoApiWrapper.ThirdPipeRequestParameter(ParameterType_t.FDS_PARAM_TYPE_STRING,
                IsOffHourKey, tsRequest.IsOffHour ? "1" : "0"));

            // Add FieldNames
            string fields = string.Join(FieldSeparator, tsRequest.Fields);
            // An empty field list adds no field parameter at all, leaving the choice of columns to
            // the service.
            if (!string.IsNullOrEmpty(fields))
            {
                parameters.Add(new BelrevoApiWrapper.ThirdPipeRequestParameter(ParameterType_t.FDS_PARAM_TYPE_STRING,
                    FieldList, fields));
            }

            // Add Date and Timestamp Parameters
            TimeSalesDateTime start = TimeSalesDateTime.ConvertFromGmtToTimeZone(tsRequest.StartTime,
                tsRequest.TimeZone);
            // Values without time info are returned unchanged by the conversion, so date-only
            // requests keep their dates.
            TimeSalesDateTime end = TimeSalesDateTime.ConvertFromGmtToTimeZone(tsRequest.EndTime, tsRequest.TimeZone);

            string startDate = start.GetyyyyMMdd();
            string startTime = start.GetHHmmss();
            string endDate = end.GetyyyyMMdd();
            string endTime = end.GetHHmmss();
            // These stay empty unless the market hours lookup succeeds, which makes the fallback
            // below use the full-day bin times.
            string marketOpenTime = string.Empty;
            string marketCloseTime = string.Empty;

            if (!string.IsNullOrEmpty(startDate))
            {
                parameters.Add(new BelrevoApiWrapper.ThirdPipeRequestParameter(ParameterType_t.FDS_PARAM_TYPE_STRING,
                    StartDateKey, startDate));
            }

            if (!string.IsNullOrEmpty(endDate))
            {
                parameters.Add(new BelrevoApiWrapper.ThirdPipeRequestParameter(ParameterType_t.FDS_PARAM_TYPE_STRING,
                    EndDateKey, endDate));
            }

            // Send start from market open if user is asking back in time
            if (!tsRequest.IsOffHour)
            {
                // Any failure while looking up market hours is swallowed so the request can still
                // be sent with the full-day defaults.
                try
                {
                    Random rnd = new Random();
                    // The lower bound makes the hex id always eight digits, since values from
                    // 286331153 up format as at least 11111111.
                    string workingGuid = rnd.Next(286331153, 999999999).ToString("X");
                    string marketTimeJs = FetcherWrapper.ThirdPipeWrapper.GetMarketTime(tsRequest.Ticker, workingGuid)?.DataAsString;

                    if (!string.IsNullOrEmpty(marketTimeJs))
                    {
                        // The reply is keyed by ticker, and a missing key throws into the catch
                        // below, leaving open and close empty.
                        var marketTime = JsonConvert
                            .DeserializeObject<Dictionary<string, MarketHoursResponse>>(marketTimeJs)[tsRequest.Ticker];
                        marketOpenTime = marketTime.MarketOpen;
                        marketCloseTime = marketTime.MarketClose;
                    }
                }
                catch (Exception) { }


                if (string.IsNullOrEmpty(startTime))
                {
                    // Market open is sent with "00" seconds appended, so an open of "0930" becomes
                    // "093000".
                    startTime = string.IsNullOrEmpty(marketOpenTime) ? BinStartTime : marketOpenTime + "00";
                }

                // The same rule applies to the close: "1600" becomes "160000", and with no close
                // found the end is 235959.
                if (string.IsNullOrEmpty(endTime))
                {
                    endTime = string.IsNullOrEmpty(marketCloseTime) ? BinEndTime : marketCloseTime + "00";
                }

                parameters.Add(new BelrevoApiWrapper.ThirdPipeRequestParameter(ParameterType_t.FDS_PARAM_TYPE_STRING,
                    StartTimeKey, startTime));
                parameters.Add(new BelrevoApiWrapper.ThirdPipeRequestParameter(ParameterType_t.FDS_PARAM_TYPE_STRING,
                    EndTimeKey, endTime));
            }
            else
            {
                // Off-hour runs skip the market hours lookup and fall back to the whole day,
                // 000000 to 235959.
                startTime = string.IsNullOrEmpty(startTime) ? BinStartTime : startTime;
                endTime = string.IsNullOrEmpty(endTime) ? BinEndTime : endTime;
                parameters.Add(new BelrevoApiWrapper.ThirdPipeRequestParameter(ParameterType_t.FDS_PARAM_TYPE_STRING,
                    StartTimeKey, startTime));
                parameters.Add(new BelrevoApiWrapper.ThirdPipeRequestParameter(ParameterType_t.FDS_PARAM_TYPE_STRING,
                    EndTimeKey, endTime));
            }

            // With only a start date, today's UTC date is sent as the end date.
            if (!string.IsNullOrEmpty(startDate) && string.IsNullOrEmpty(endDate))
            {
                DateTime time = DateTime.UtcNow;
                endDate = TimeSalesDateTime.FromDate(time.Year, time.Month, time.Day).GetyyyyMMdd();
                parameters.Add(new BelrevoApiWrapper.ThirdPipeRequestParameter(ParameterType_t.FDS_PARAM_TYPE_STRING,
                    EndDateKey, endDate));
            }

            // Request latest data points and reverse them to show earliest first
            parameters.Add(new BelrevoApiWrapper.ThirdPipeRequestParameter(ParameterType_t.FDS_PARAM_TYPE_STRING,
                "date_sorting", "descending"));

            // Add Count
            parameters.Add(new BelrevoApiWrapper.ThirdPipeRequestParameter(ParameterType_t.FDS_PARAM_TYPE_STRING,
                Count, FetchSizeLimit));

            // The returned list is consumed by GetTimeSalesResponse, which passes it straight to
            // the service call.
            return parameters;
        }

        /// <summary>
        /// Get the Time and Sales Service server response for a specified set of Ticker(s) with the specified criteria
        /// </summary>
        /// <param name="request">The parameters for requesting data.</param>
        /// <returns>the TimeSalesFetchRequest for an asynchronous fetch</returns>
        public TimeSalesServiceResponse GetTimeSalesResponse(TimeSalesServiceRequest request)
        {
            // The time zone must be known because the start and end are converted from GMT into
            // it.
            Contract.Requires(request != null);
            Contract.Requires(!request.TimeZone.Equals(TimeZoneWrapper.UnknownTimeZone));

            TimeSalesServiceResponse fixedResponse;
            try
            {
                IResponse res = null;
                ILogInfoManager logInfoMan = _loggingService.GetLogger(LoggingConstants.SyvarelStartupLoggingKey);
                IEnumerable<BelrevoApiWrapper.ThirdPipeRequestParameter> parameters =
                    ChartingServiceWrapper.GetParametersForChartingService(request);
                // The second delegate reads res after the call, so it relies on the call having
                // set res.
                logInfoMan.TimeAction(LoggingConstants.ThirdPipe, () =>
                {
                    res = FetcherWrapper.ThirdPipeWrapper.GetChartingServiceResponse(parameters);
                }, () => new ThirdPipeCall(LoggingConstants.TickHistory, res.GetHeaderValue(LoggingConstants.ChainIdKey)));

                // A null or empty body deserializes to null, which becomes an empty response
                // below.
                TimeSalesChartingResponse response = ChartingServiceWrapper.GenerateResponse(res.DataAsString);
               
                // An empty response from GetEmptyResponse still goes through the reverse, so its
                // Values must be non-null.
                fixedResponse = response == null
                    ? TimeSalesServiceResponse.GetEmptyResponse(request)
                    : TimeSalesChartingResponse.ConvertToTimeSalesServiceResponse(response);

                // Charting Service returns data in descending order. The grids need the data sorted in ascending alway
                // So reverse the list
                fixedResponse.Values = fixedResponse.Values.Reverse();
            }
            catch (Exception)
            {
                // Any exception, including a failed call or bad JSON, yields an empty response for
                // the request.
                fixedResponse = TimeSalesServiceResponse.GetEmptyResponse(request);
            }

            // A response is returned as is only when it has both columns and rows; otherwise an
            // empty response carries just the error code and text.
            if (fixedResponse.FieldNames.Any() && fixedResponse.Values.Any()) return fixedResponse;

            TimeSalesServiceResponse failedResponse = TimeSalesServiceResponse.GetEmptyResponse(request);
            failedResponse.ErrorCode = fixedResponse.ErrorCode;
            failedResponse.ErrorDescription = fixedResponse.ErrorDescription;
            return failedResponse;
        }

        /// <summary>
        /// Generates a Response given the raw results http response.
        /// </summary>
        /// <param name="rawResults">The response from the server in JSON format.</param>
        /// <returns>The response object for the request.</returns>
        internal static TimeSalesChartingResponse GenerateResponse(string rawResults)
        {
            return JsonConvert.DeserializeObject<TimeSalesChartingResponse>(rawResults);
        }
    }
}
