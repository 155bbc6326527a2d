using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using System.Text;
using BelreVo.Interop.DataService;
using BelreVo.Platform.Application.ICS.Core.Logging;
using BelreVo.Platform.Application.ICS.Core.Services;
using Newtonsoft.Json;

namespace BelreVo.Platform.Application.ICS.ICS_Data_Fetcher
{
    /// <summary>
    /// Fetches time and sales data.
    /// </summary>
    public class TickHistoryWrapper : ITimeSalesServerWrapper
    {
        #region Constant and Static Fields

        /// <summary>
        /// The field separator used by the TickHistory Service
        /// </summary>
        private const char FieldSeparator = ',';

        /// <summary>
        /// Json member name for value 'Id'.
        /// </summary>
        private const string IdKey = "Id";

        /// <summary>
        /// Json member name for value 'Interval'.
        /// </summary>
        private const string IntervalKey = "Interval";

        /// <summary>
        /// The off hours key
        /// </summary>
        private const string IsOffHourKey = "OH";

        /// <summary>
        /// Key for passing the requested fields
        /// </summary>
        private const string FieldKey = "Fields";

        /// <summary>
        /// Key for passing the request start time (YYYYMMDD)
        /// </summary>
        private const string SdKey = "Sd";

        /// <summary>
        /// Key for passing the request end time (YYYYMMDD)
        /// </summary>
        private const string EdKey = "Ed";

        /// <summary>
        /// Key for passing the request start time (HHMMSS)
        /// </summary>
        private const string StKey = "St";

        /// <summary>
        /// Key for passing the request end time (HHMMSS)
        /// </summary>
        private const string EtKey = "Et";


        /// <summary>
        /// Key for specifying the reply format (JSON, Plaintext or CSV
        /// </summary>
        private const string Format = "Format";

        /// <summary>
        /// TickHistory serer reply format keyword
        /// </summary>
        private const string Json = "json";

        /// <summary>
        /// Key for the maximum number of rows that should be sent back with every reply
        /// </summary>
        private const string FetchSize = "count";

        /// <summary>
        /// Rows are always sorted in descending order in TickHistory
        /// </summary>
        private const bool IsDataSortedInDescendingOrder = true;


        /// <summary>
        /// Maximum limit for the number of rows that will be returned by the TickHistory Server
        /// </summary>
        private const string FetchSizeLimit = "25000";
        #endregion

        #region Fields

        /// <summary>
        /// The logging manager
        /// </summary>
        private readonly ILoggingService _loggingService;

        /// <summary>
        /// Initializes a new instance of the <see cref="TickHistoryWrapper"/> class.
        /// Instantiates a new TickHistoryWrapper and starts a TickHistory call with specified parameters
        /// </summary>
        /// <param name="loggingService">The logging manager to use for logging</param>
        public TickHistoryWrapper(ILoggingService loggingService)
        {
            // The logger is needed on every fetch to time the tick history call.
            Contract.Requires(loggingService != null);
            _loggingService = loggingService;
        }
        #endregion

        #region Public Methods

        /// <summary>
        /// Get the Time and Sales Service server response for a specified set of Ticker(s) with the specified criteria
        /// </summary>
        /// <param name="request">The request to fetch time and sales data.</param>
        /// <returns>the TimeSalesFetchRequest for an asynchronous fetch</returns>
        public TimeSalesServiceResponse GetTimeSalesResponse(TimeSalesServiceRequest request)
        {
            Contract.Requires(request != null);
            Contract.Requires(!request.TimeZone.Equals(TimeZoneWrapper.UnknownTimeZone));

            // Parameters are built outside the try block, so a failure while building them reaches
            // the caller instead of becoming an empty response.
            IEnumerable<BelrevoApiWrapper.ThirdPipeRequestParameter> parameters = GetParameters(request);
            TimeSalesServiceResponse response;
            try
            {
                // The timing callback reads res after the call, so it depends on the call having
                // assigned it.
                IResponse res = null;
                ILogInfoManager logInfoMan = _loggingService.GetLogger(LoggingConstants.SyvarelStartupLoggingKey);
                logInfoMan.TimeAction(LoggingConstants.ThirdPipe, () =>
                {
                    res = FetcherWrapper.ThirdPipeWrapper.GetTickHistory(parameters);
                }, () => new ThirdPipeCall(LoggingConstants.TickHistory, res.GetHeaderValue(LoggingConstants.ChainIdKey)));

                // A null or empty body parses to null and is replaced by an empty response for the
                // request.
                response = GenerateResponse(res.DataAsString);
                response = response ?? TimeSalesServiceResponse.GetEmptyResponse(request);

                // TickHistory returns data in descending order. The grids need the data sorted in ascending alway
                // So reverse the list
                response.Values = response.Values.Reverse();
            }
            catch (Exception)
            {
                response = TimeSalesServiceResponse.GetEmptyResponse(request);
            }

            // Rows are returned only when both columns and data are present; otherwise only the
            // error code and text are kept on an empty response.
            if (response.FieldNames.Any() && response.Values.Any()) return response;

            TimeSalesServiceResponse failedResponse = TimeSalesServiceResponse.GetEmptyResponse(request);
            failedResponse.ErrorCode = response.ErrorCode;
            failedResponse.ErrorDescription = response.ErrorDescription;
            return failedResponse;
        }
        #endregion
        #region Private Methods

        /// <summary>
        /// Generates the parameters to be passed in to TickHistoryServer for fetching raw Time and Sales data
        /// </summary>
        /// <param name="tsRequest">The request to fetch time and sales data.</param>
        /// <returns>The parameters to be passed into TickHistory server</returns>
        internal static IEnumerable<BelrevoApiWrapper.ThirdPipeRequestParameter> GetParameters(
            TimeSalesServiceRequest tsRequest)
        {
            List<BelrevoApiWrapper.ThirdPipeRequestParameter> parameters =
                new List<BelrevoApiWrapper.ThirdPipeRequestParameter>();

            // Add SymbolList
            parameters.Add(new BelrevoApiWrapper.ThirdPipeRequestParameter(ParameterType_t.FDS_PARAM_TYPE_STRING,
                Format, Json));
            // The ticker is sent under "Id" and the interval id is sent without any prefix, unlike
            // the charting service.
            parameters.Add(new BelrevoApiWrapper.ThirdPipeRequestParameter(ParameterType_t.FDS_PARAM_TYPE_STRING,
                IdKey, tsRequest.Ticker));

            string interval = tsRequest.Interval.ResolvedId;

            parameters.Add(new BelrevoApiWrapper.ThirdPipeRequestParameter(ParameterType_t.FDS_PARAM_TYPE_STRING,
                IntervalKey, interval));
            parameters.Add(new BelrevoApiWrapper.ThirdPipeRequestParameter(ParameterType_t.FDS_PARAM_TYPE_STRING,
                IsOffHourKey, tsRequest.IsOffHour ? "1" : "0"));

            // Add FieldNames
            StringBuilder fields = new StringBuilder();
            foreach (string field in tsRequest.Fields)
            {
                // Each field is followed by a comma, and the trailing one is trimmed below, so
                // "A","B" becomes "A,B".
                fields.Append(field).Append(FieldSeparator);
            }

            string tempFields = fields.ToString();
            // TrimEnd removes every trailing comma, so empty fields at the end of the list vanish
            // as well.
            tempFields = tempFields.TrimEnd(FieldSeparator);

            if (!string.IsNullOrEmpty(tempFields))
            {
                parameters.Add(new BelrevoApiWrapper.ThirdPipeRequestParameter(ParameterType_t.FDS_PARAM_TYPE_STRING,
                    FieldKey, tempFields));
            }

            // Add Date and Timestamp Parameters
            TimeSalesDateTime start = TimeSalesDateTime.ConvertFromGmtToTimeZone(tsRequest.StartTime,
                tsRequest.TimeZone);
            TimeSalesDateTime end = TimeSalesDateTime.ConvertFromGmtToTimeZone(tsRequest.EndTime, tsRequest.TimeZone);

            string startDate = start.GetyyyyMMdd();
            string startTime = start.GetHHmmss();
            string endDate = end.GetyyyyMMdd();
            string endTime = end.GetHHmmss();

            if (!string.IsNullOrEmpty(startDate))
            {
                parameters.Add(new BelrevoApiWrapper.ThirdPipeRequestParameter(ParameterType_t.FDS_PARAM_TYPE_STRING,
                    SdKey, startDate));
            }

            if (!string.IsNullOrEmpty(endDate))
            {
                parameters.Add(new BelrevoApiWrapper.ThirdPipeRequestParameter(ParameterType_t.FDS_PARAM_TYPE_STRING,
                    EdKey, endDate));
            }

            // Unlike the charting service, a missing time is simply left out, so the server
            // applies its own default.
            if (!string.IsNullOrEmpty(startTime))
            {
                parameters.Add(new BelrevoApiWrapper.ThirdPipeRequestParameter(ParameterType_t.FDS_PARAM_TYPE_STRING,
                    StKey, startTime));
            }

            if (!string.IsNullOrEmpty(endTime))
            {
                parameters.Add(new BelrevoApiWrapper.ThirdPipeRequestParameter(ParameterType_t.FDS_PARAM_TYPE_STRING,
                    EtKey, endTime));
            }

            // With a start date but no end date, today's UTC date is added as the end.
            if (!string.IsNullOrEmpty(startDate) && string.IsNullOrEmpty(endDate))
            {
                DateTime time = DateTime.UtcNow;
                endDate = TimeSalesDateTime.FromDate(time.Year, time.Month, time.Day).GetyyyyMMdd();
                parameters.Add(new BelrevoApiWrapper.ThirdPipeRequestParameter(ParameterType_t.FDS_PARAM_TYPE_STRING,
                    EdKey, endDate));
            }

            // Request latest data points and reverse them to show earliest first
            parameters.Add(new BelrevoApiWrapper.ThirdPipeRequestParameter(ParameterType_t.FDS_PARAM_TYPE_STRING,
                "date_sorting", "descending"));

            // Add FetchSize
            parameters.Add(new BelrevoApiWrapper.ThirdPipeRequestParameter(ParameterType_t.FDS_PARAM_TYPE_STRING,
                FetchSize, FetchSizeLimit));

            return parameters;
        }


        /// <summary>
        /// Generates a Response given the raw results http response.
        /// </summary>
        /// <param name="rawResults">The response from the server in JSON format.</param>
        /// <returns>The response object for the request, or null if something fails.</returns>

        internal static TimeSalesServiceResponse GenerateResponse(string rawResults)
        {
            // The reply is deserialized straight into the shared response type; a null or empty
            // body gives null.
            return JsonConvert.DeserializeObject<TimeSalesServiceResponse>(rawResults);
        }
        #endregion
    }
}
