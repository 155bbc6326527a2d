namespace BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.SnapshotService
{
    using System;
    using System.Collections.Generic;
    using System.Linq;

    using BelreVo.Platform.Application.ICS.Core.Logging;
    using BelreVo.Platform.Application.ICS.Core.Services;
    using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.BelrevoApiWrapper;
    using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.FdfApiWrapper;
    using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.RealTime;
    using BelreVo.Interop.DataService;
    using BelreVo.Platform.Application.ICS.Utilities;

    using Newtonsoft.Json.Linq;

    /// <summary>
    /// Interface for requesting data from the FDS Snapshot Service.
    /// </summary>
    public class FdsSnapshotService : IFdsSnapshotService
    {
        private readonly ILoggingService _loggingService;

        /// <summary>
        /// Initializes a new instance of the <see cref="FdsSnapshotService"/> class.
        /// </summary>
        public FdsSnapshotService()
        {
            _loggingService = new DefaultLoggingService();
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="FdsSnapshotService"/> class.
        /// </summary>
        /// <param name="loggingService">The logging service to use; cannot be null.</param>
        public FdsSnapshotService(ILoggingService loggingService)
        {
            if (loggingService == null)
            {
                throw new ArgumentNullException(nameof(loggingService));
            }

            this._loggingService = loggingService;
        }

        /// <inheritdoc />
        public SnapshotServiceResponse RequestSnapshots(ISet<SnapshotServiceRequest> requests)
        {
            var requestParameters = GenerateParameters(requests);
            SnapshotServiceResponse response;
            try
            {
                IResponse thirdPipeResponse = null;
                // If the Ids parameter is empty or absent, no service call is made and a local
                // 403-style reply is built instead. With the current GenerateParameters, Ids is
                // always present, so an empty request set takes this branch.
                if (requestParameters.Exists(param => param.ParameterName == "Ids" && param.ParameterValue == String.Empty) ||
                    !requestParameters.Exists(param => param.ParameterName == "Ids"))
                {
                    // The lookup is case-insensitive because the parameter is added as "Fields".
                    response = SnapshotServiceResponse.GenerateNoIdResponse(requestParameters.Find(param => param.ParameterName.Equals("FIELDS", StringComparison.InvariantCultureIgnoreCase))?.ParameterValue ?? String.Empty);
                }
                else
                {
                    this._loggingService.GetLogger(LoggingConstants.SyvarelStartupLoggingKey).TimeAction<ThirdPipeCall>(
                        LoggingConstants.ThirdPipe,
                        () =>
                        {
                            thirdPipeResponse = FetcherWrapper.ThirdPipeWrapper.GetSnapshotServiceResponse(requestParameters);
                        },
                        () =>
                        {
                            // This factory reads thirdPipeResponse after the action has run. If
                            // the call threw, the variable is still null.
                            return new ThirdPipeCall(LoggingConstants.SnapshotService, thirdPipeResponse.GetHeaderValue(LoggingConstants.ChainIdKey));
                        });

                    // For a failed call, the raw body becomes the error description.
                    response = thirdPipeResponse.RequestSucceeded() ?
                        SnapshotServiceResponse.FromJson(thirdPipeResponse.DataAsString) :
                        SnapshotServiceResponse.CreateErrorResponse(thirdPipeResponse.DataAsString);
                }
            }
            catch (Exception ex)
            {
                response = SnapshotServiceResponse.CreateErrorResponse(ex.Message);
            }

            return response;
        }

        #region helper methods

        /// <summary>
        /// Generates a query of all the requests
        /// </summary>
        /// <param name="requests"> A collection of <see cref="SnapshotServiceRequest"/>.</param>
        /// <returns>
        /// A list of <see cref="ThirdPipeRequestParameter"/>.
        /// </returns>
        private static List<ThirdPipeRequestParameter> GenerateParameters(ISet<SnapshotServiceRequest> requests)
        {
            if (requests == null)
            {
                throw new ArgumentNullException(nameof(requests));
            }

            var requestParameters = new List<ThirdPipeRequestParameter>
                                        {
                                            new ThirdPipeRequestParameter(ParameterType_t.FDS_PARAM_TYPE_STRING, "Req_Id", "ICS"),
                                            new ThirdPipeRequestParameter(ParameterType_t.FDS_PARAM_TYPE_STRING, "Format", "json"),
                                            new ThirdPipeRequestParameter(ParameterType_t.FDS_PARAM_TYPE_STRING, "Serv", "FDS1")
                                        };

            // Tickers and fields are merged across all requests into one request. Every ticker is
            // asked for the union of all fields, not only its own fields.
            var uniqueTickers = new HashSet<String>();
            var uniqueFields = new HashSet<String>();
            foreach (var snapshotServiceRequest in requests)
            {
                var ticker = snapshotServiceRequest.Ticker;
                uniqueTickers.Add(ticker);

                foreach (var field in snapshotServiceRequest.Fields)
                {
                    uniqueFields.Add(field);
                }
            }

            requestParameters.Add(new ThirdPipeRequestParameter(ParameterType_t.FDS_PARAM_TYPE_STRING, "Ids", GenerateDelimitedStringOfUniqueElements(uniqueTickers)));
            requestParameters.Add(new ThirdPipeRequestParameter(ParameterType_t.FDS_PARAM_TYPE_STRING, "Fields", GenerateDelimitedStringOfUniqueElements(uniqueFields)));
            return requestParameters;
        }

        /// <summary>
        /// Take a <see cref="ISet{T}"/> and generate a list of unique elements.
        /// </summary>
        /// <param name="uniqueElements">
        /// The unique elements.
        /// </param>
        /// <returns>
        /// The <see cref="string"/>.
        /// </returns>
        private static string GenerateDelimitedStringOfUniqueElements(ISet<string> uniqueElements)
        {
            if (uniqueElements == null)
            {
                throw new ArgumentNullException(nameof(uniqueElements));
            }

            var sb = new System.Text.StringBuilder();
            // The order follows HashSet enumeration, which is not defined. Worked example:
            // {"A","B"} gives "A,B" or "B,A". An empty set gives "", which triggers the no-id
            // path.
            foreach (var uniqueElement in uniqueElements)
            {
                if (sb.Length > 0)
                {
                    sb.Append(",");
                }
                sb.Append(uniqueElement);
            }

            return sb.ToString();
        }

        #endregion
    }

    public class SnapshotServiceRequest
    {
        /*
         * Fields
         */
        private readonly String _ticker;

        private readonly ISet<String> _fields;

        /*
         * Properties
         */
        public String Ticker => _ticker;

        public ISet<String> Fields => _fields;

        /*
         * Constructor(s)
         */
        private SnapshotServiceRequest(String ticker, IEnumerable<String> fields)
        {
            if (ticker == null)
            {
                throw new ArgumentNullException(nameof(ticker));
            }
            if (fields == null)
            {
                throw new ArgumentNullException(nameof(fields));
            }

            _ticker = ticker;
            // The fields are copied into a new set, so later changes to the caller's sequence do
            // not affect this request, and duplicate fields are removed.
            _fields = new HashSet<String>(fields);
        }

        /*
         * Methods
         */
        public static SnapshotServiceRequest Create(String ticker, IEnumerable<String> fields, FidsInfoServiceWrapper fidsInfo)
        {
            var extrapolatedFields = new List<String>();
            // Each field keeps its own entry, and certain field types pull in companion fields.
            // Price and date fields add a time or date field plus GMT_OFFSET, and money-currency
            // fields add PRICE_CURRENCY. The set removes duplicates when several fields add the
            // same companion.
            foreach (var field in fields)
            {
                extrapolatedFields.Add(field);
                var fid = Fetcher_Globals.GetFidFromField(field);
                var fieldType = fidsInfo.GetFieldType(fid);
                if (fieldType == BelreVo.Interop.EvdaRex.FieldType.RT_PriceType)
                {
                    extrapolatedFields.Add("LAST_TIME_1");
                    extrapolatedFields.Add("GMT_OFFSET");
                }
                else if (fieldType == BelreVo.Interop.EvdaRex.FieldType.RT_DateType)
                {
                    extrapolatedFields.Add("LAST_DATE_1");
                    extrapolatedFields.Add("GMT_OFFSET");
                }
                else if (fieldType == BelreVo.Interop.EvdaRex.FieldType.RT_DecimalType)
                {
                    extrapolatedFields.Add("PRICE_CURRENCY");
                }
            }

            return new SnapshotServiceRequest(ticker, extrapolatedFields);
        }
    }

    public class SnapshotServiceResponse
    {
        /*
         * Members
         */
        private static readonly string noIdResponseJson = @"{{""Error"":[403,""No symbols or chain specified in the Query String""],""Host"":""BelreVo"",""Request ID"":""ICS"",""Requested Fields"":""{0}"",""Requested Symbols"":"""",""Service"":""ICS""}}";
        private readonly Boolean _isSuccessful;
        private readonly String _errorDescription;
        private readonly Dictionary<String, TickerResponse> _tickerResponsesByTicker;

        // constant defined by syvarel server when requesting a bad id
        private const String SymbolNotFoundMessage = "Symbol not found";

        public static SnapshotServiceResponse GenerateNoIdResponse(string fields)
        {
            return SnapshotServiceResponse.FromJson(string.Format(noIdResponseJson, fields));
        }

        /// <summary>
        /// Flag for whether communication to the FDS Snapshot Service was successful.
        /// </summary>
        /// <remarks>
        /// True iff there were no errors trying to contact the service,
        /// AND there were no errors reported in the response object.
        /// </remarks>
        public Boolean IsSuccessful
        {
            get
            {
                if (!_isSuccessful)
                {
                    return false;
                }
                if (!String.IsNullOrEmpty(ErrorDescription))
                {
                    return false;
                }
                // A reply with no ticker entries counts as successful. Otherwise at least one
                // ticker must have succeeded, so a partial failure still reports success.
                if (!_tickerResponsesByTicker.Any())
                {
                    return true;
                }
                return _tickerResponsesByTicker.Values.Any(tr => tr.IsSuccessful);
            }
        }

        /// <summary>
        /// The error message, if any, returned from the service.
        /// </summary>
        public String ErrorDescription => _errorDescription;

        /// <summary>
        /// Gets the response for the given ticker. Will return a blank
        /// unsuccessful response if no ticker response was returned for the
        /// given ticker.
        /// </summary>
        /// <param name="ticker">Ticker of response to retrieve.</param>
        /// <returns>Retrieved response, if any.</returns>
        public TickerResponse GetTickerResponse(String ticker)
        {
            if (ticker == null)
            {
                throw new ArgumentNullException(nameof(ticker));
            }

            TickerResponse tickerResponse;
            _tickerResponsesByTicker.TryGetValue(ticker, out tickerResponse);
            // A ticker that is absent from the reply gets an error response instead of null.
            return tickerResponse ?? TickerResponse.GenerateErrorResponse(ticker, "Unrequested ticker.");
        }

        private SnapshotServiceResponse(String errorDescription, IEnumerable<TickerResponse> tickerResponses, Boolean successful)
        {
            if (errorDescription == null)
            {
                throw new ArgumentNullException(nameof(errorDescription));
            }
            if (tickerResponses == null)
            {
                throw new ArgumentNullException(nameof(tickerResponses));
            }

            _errorDescription = errorDescription;
            _tickerResponsesByTicker = new Dictionary<String, TickerResponse>();
            foreach (var tickerResponse in tickerResponses)
            {
                // If tickers repeat, the later response for a ticker overwrites the earlier one.
                _tickerResponsesByTicker[tickerResponse.Ticker] = tickerResponse;
            }
            _isSuccessful = successful;
        }

        /// <summary>
        /// Generates a failed response
        /// </summary>
        /// <param name="errorDescription">
        /// The error description.
        /// </param>
        /// <returns>
        /// The <see cref="SnapshotServiceResponse"/>.
        /// </returns>
        internal static SnapshotServiceResponse CreateErrorResponse(String errorDescription)
        {
            return new SnapshotServiceResponse(errorDescription, Enumerable.Empty<TickerResponse>(), false);
        }

        /// <summary>
        /// Generates a successful response
        /// </summary>
        /// <param name="tickerResponses"> A collection of <see cref="TickerResponse"/>.</param>
        /// <returns>
        /// A <see cref="SnapshotServiceResponse"/>.
        /// </returns>
        internal static SnapshotServiceResponse CreateSuccessfulResponse(IEnumerable<TickerResponse> tickerResponses)
        {
            return new SnapshotServiceResponse(String.Empty, tickerResponses, true);
        }

        public static SnapshotServiceResponse FromJson(String json)
        {
            try
            {
                return FromJsonImpl(json);
            }
            catch (Exception ex)
            {
                return CreateErrorResponse(ex.Message);
            }
        }

        public static SnapshotServiceResponse FromJsonImpl(String json)
        {
            if (json == null)
            {
                throw new ArgumentNullException(nameof(json));
            }

            JObject jsonObject = JObject.Parse(json);

            // This expects an "Error" array whose second element is the message. Without it a cast
            // or index fails, and FromJson turns that into an error response.
            String error = (String) ((JArray) jsonObject["Error"])[1];
            if (!String.IsNullOrEmpty(error))
            {
                return CreateErrorResponse(error);
            }

            // Only the tickers listed in "Requested Symbols" are read. Each one must appear as a
            // top-level key, or the cast gives null and the next line throws.
            string[] ids = ((string) jsonObject["Requested Symbols"])
                .Split(new string[] { "," },
                    StringSplitOptions.RemoveEmptyEntries);
            var tickerResponses = new List<TickerResponse>();
            foreach (var id in ids)
            {
                var tickerResponse = (JObject)jsonObject[id];
                var tickerStale = (string)tickerResponse["Stale"];
                // "Symbol not found" is not treated as an error. The ticker still produces a
                // success response, but every value is replaced with NA. Any other non-empty Stale
                // text becomes a per-ticker error.
                var isValidTicker = !tickerStale.Equals(SymbolNotFoundMessage, StringComparison.InvariantCultureIgnoreCase);
                if (!String.IsNullOrEmpty(tickerStale) && isValidTicker)
                {
                   tickerResponses.Add(TickerResponse.GenerateErrorResponse(id, tickerStale));
                    continue;
                }
                var fieldsAndValues = (JObject)tickerResponse["Fields"];
                var fieldValuesByName = new Dictionary<String, String>();
                // Fields are nested in two levels. The outer key is not kept, so the same field
                // name under two outer keys ends up with the last value.
                foreach (var rdmFieldAndValues in fieldsAndValues)
                {
                    foreach (var serviceFieldAndValue in (JObject)rdmFieldAndValues.Value)
                    {
                        var serviceField = serviceFieldAndValue.Key;
                        var value = isValidTicker ? (String)serviceFieldAndValue.Value : NA.Val;
                        fieldValuesByName[serviceField] = value;
                    }
                }

                tickerResponses.Add(TickerResponse.GenerateSuccessResponse(id, fieldValuesByName));
            }

            return SnapshotServiceResponse.CreateSuccessfulResponse(tickerResponses);
        }

        /*
         * Definitions
         */
        public class TickerResponse
        {
            /*
             * Members
             */
            private readonly String _errorDescription;
            private readonly String _ticker;
            private readonly Dictionary<String, String> _fieldValuesByName;

            /*
             * Methods
             */

            /// <summary>
            /// Generates a ticker error response
            /// </summary>
            /// <param name="ticker">
            /// The ticker.
            /// </param>
            /// <param name="errorDescription">
            /// The error description.
            /// </param>
            /// <returns>
            /// The <see cref="TickerResponse"/>.
            /// </returns>
            internal static TickerResponse GenerateErrorResponse(String ticker, String errorDescription)
            {
                return new TickerResponse(ticker, new Dictionary<String, String>(), errorDescription);
            }

            /// <summary>
            /// Generates a ticker success response
            /// </summary>
            /// <param name="ticker">
            /// The ticker.
            /// </param>
            /// <param name="fieldValuesByName">
            /// The field values by name.
            /// </param>
            /// <returns>
            /// The <see cref="TickerResponse"/>.
            /// </returns>
            internal static TickerResponse GenerateSuccessResponse(String ticker, IDictionary<String, String> fieldValuesByName)
            {
                return new TickerResponse(ticker, fieldValuesByName, String.Empty);
            }

            /// <summary>
            /// Flag for whether the service successfully returned data for the ticker.
            /// </summary>
            public Boolean IsSuccessful => String.IsNullOrEmpty(ErrorDescription);

            /// <summary>
            /// The error message, if any.
            /// </summary>
            public String ErrorDescription => _errorDescription;

            /// <summary>
            /// The RDM ticker the response is for.
            /// </summary>
            public String Ticker => _ticker;

            /// <summary>
            /// The fields for which a response was returned.
            /// </summary>
            public IEnumerable<String> Fields => _fieldValuesByName.Keys;

            /// <summary>
            /// Returns the value for the given field, if any. Returns the NA value if there was no
            /// field value for the given field.
            /// </summary>
            /// <param name="fieldName">Name of the field to return the value for.</param>
            /// <returns>The value, or the NA value if none was found.</returns>
            public String GetFieldValueOrDefault(String fieldName)
            {
                if (fieldName == null)
                {
                    throw new ArgumentNullException(nameof(fieldName));
                }

                String value;
                _fieldValuesByName.TryGetValue(fieldName, out value);
                return value ?? NA.Val;
            }

            private TickerResponse(String ticker, IDictionary<String, String> fieldValuesByName, String errorDescription)
            {
                if (ticker == null)
                {
                    throw new ArgumentNullException(nameof(ticker));
                }
                if (fieldValuesByName == null)
                {
                    throw new ArgumentNullException(nameof(fieldValuesByName));
                }
                if (errorDescription == null)
                {
                    throw new ArgumentNullException(nameof(errorDescription));
                }

                _ticker = ticker;
                // The field values are copied so that changes the caller makes to its dictionary
                // do not reach this response.
                _fieldValuesByName = new Dictionary<String, String>(fieldValuesByName);
                _errorDescription = errorDescription;
            }
        }
    }
}
