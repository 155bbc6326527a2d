/*
 * Builds table-data requests, sends them through an in-process executor and wraps the replies in
 * receivers that later produce a TableHolder. RequestTableDataAsync picks one of two paths.
 * Formulas flagged IsACydaDex are serialized as protobuf and POSTed to the proxy, whose reply
 * carries only a request id and a first response path. Any other formula is fetched with a single
 * GET whose body is kept as workbook bytes or as JSON. TableDataReceiver then follows the
 * response-path chain, collecting one chunk per hop and raising ChunkReceived for each. Every
 * network call goes through ExecuteRequestAsync, which turns the executor's callback into a Task
 * and wires in cancellation; the static health check and the optional diagnostic dumps share these
 * helpers.
 */
using System.Linq;
using System.Collections.Generic;
using System.Threading;
using System;
using System.Threading.Tasks;
using BelreVo.Interop.DataService;
using Cydadex.Proto.General;
using BelreVo.Utilities.Atlas;
using BelreVo.Protobuf.Stach.V2;
using System.IO;
using BelreVo.OpenTracing;
using Google.Protobuf;
using OpenTracing;
using System.Runtime.Serialization;

namespace BelreVo.LEO.CoiHook.CydaDex
{
    /// <summary>
    /// Each instance holds only the parent tracing span, whose headers are added to every request
    /// it sends so the calls join the caller's trace.
    /// </summary>
    internal class CydaDexService
    {
        private const string CydaDexServiceName = "cydadex-proxy";

        private const string POCRequestEndpoint = "/v1/poc/chained-request";
        private const string RealRequestEndpoint = "/v1/table/request";

        private const string HealthCheckEndpoint = "/healthcheck";

        private const string CydaDexRequestProtoVersion = "1.0.0";

        /// <summary>
        /// Each call creates a new executor from this CLSID rather than reusing one.
        /// </summary>
        private static readonly Guid CLSID_Executor = typeof(ExecutorClass).GUID;

        /// <summary>
        /// Builds the Accept header of report requests, in the set's enumeration order. It also
        /// decides whether a report reply is kept as binary, by exact, case-sensitive comparison
        /// with the reply's Content-Type. A Content-Type carrying extra parameters therefore does
        /// not match.
        /// </summary>
        private static HashSet<string> ExcelMimeTypes = new HashSet<string>()
        {
            "application/vnd.openxmlformats-officedocument.spreadsheetml.sheet", // XLSX
            "application/vnd.ms-excel.sheet.binary.macroEnabled.12", // XLSB
        };
        /// <summary>
        /// One static logger is shared by all instances and by the nested receivers.
        /// </summary>
        private static ThreadLogger _logger = new ThreadLogger("CydaDexService");

        private ISpan _parentSpan;
        
        /// <summary>
        /// Generates requests to the ALVATEC-TABLE .NET service
        /// </summary>
        public CydaDexService(ISpan parentSpan)
        {
            _parentSpan = parentSpan;
        }

        /// <summary>
        /// This is evaluated on every access, so each table request uses the endpoint that matches
        /// the setting's current value.
        /// </summary>
        private static string RequestEndpoint =>
            Settings.ShouldUsePocEndpoint ? POCRequestEndpoint : RealRequestEndpoint;

        /// <summary>
        /// Returns a receiver that, when activated, listens to an asynchronous table request until the task is resolved.
        /// </summary>
        public Task<TableDataReceiver> RequestTableDataAsync(IProcessedTable table, CancellationToken token)
        {
            _logger.Log($"Making {table.Formula.Type} request for {table.Formula.Tag}");

            // Only IsACydaDex formulas take the chained protobuf path; every other formula goes to
            // the report path, which expects an AlvatecReportFormula.
            if (table.Formula.IsACydaDex)
            {
                return RequestCydaDexAsync(table, token);
            }

            return RequestAlvatecReportAsync(table, token);
        }

        /// <summary>
        /// The immediate reply only acknowledges the request and points to where the data will be.
        /// The table itself is fetched later by the returned receiver, starting at the
        /// Response-Path header.
        /// </summary>
        private async Task<TableDataReceiver> RequestCydaDexAsync(IProcessedTable table, CancellationToken token)
        {
            // Building the request also schedules a background debug dump of it.
            byte[] serializedPackage = GetRequestForTable(table).ToByteArray();

            IExecutor executor = CoCreateInstanceInProc.Create<IExecutor>(CLSID_Executor);
            IRequest request = executor.CreateRequest(CydaDexServiceName, RequestEndpoint);
            request.HttpMethod = HttpMethod_t.HttpMethod_POST;
            request.Data = serializedPackage;
            InjectOpenTracingHeaders(request, _parentSpan);
            request.SetHeader("Content-Type", "application/x-protobuf");
            request.SetHeader("Accept", "application/x-protobuf");
            request.SetAllowResync(false);
            IResponse response = await ExecuteRequestAsync(executor, request, token).ConfigureAwait(false);

            // Service errors are read from the package's Error field, not from the HTTP status, so
            // parsing comes before any error check.
            CydaDexResponseV1 responsePackage = CydaDexResponseV1.Parser.ParseFrom((byte[])response.DataAsBinary);
            if (responsePackage == null)
            {
                throw new Exception("Unable to deserialize CydaDexResponse package");
            }

            if (responsePackage.Error != null)
            {
                Log.Error($"CydaDexServiceError: StatusCode={responsePackage.Error.Code}, Message={responsePackage.Error.Message}");

                // The error code is carried into the exception, where it decides whether the
                // message may be shown in the sheet.
                throw new CydaDexServiceFailureException(responsePackage.Error.Code, responsePackage.Error.Message);
            }

            // Without a starting path the receiver would have nothing to poll, so the request
            // fails here, before a receiver is built.
            string responsePath = response.GetHeaderValue("Response-Path");
            if (string.IsNullOrEmpty(responsePath))
            {
                throw new Exception("Response-Path header missing from cydadex service response");
            }

            return new TableDataReceiver(table, responsePackage.RequestId, responsePath, token, _parentSpan);
        }

        /// <summary>
        /// The formula's ReportParameters are used as the request path of a single GET to the
        /// service the formula names. The returned receiver already holds the data, so no polling
        /// follows.
        /// </summary>
        private async Task<TableDataReceiver> RequestAlvatecReportAsync(IProcessedTable table, CancellationToken token)
        {
            try
            {
                // This path assumes that any formula that is not a table formula is a
                // AlvatecReportFormula; with another type, the cast gives null and the next line
                // throws.
                AlvatecReportFormula formula = table.Formula as AlvatecReportFormula;

                var reportServiceName = formula.ReportServiceName;
                var reportParameters = formula.ReportParameters;
                
                // An empty service name fails before any executor is created.
                if (string.IsNullOrEmpty(reportServiceName))
                {
                    throw new Exception("FDSREPORT error - no service name specified");
                }

                Log.Info($"Making FDSREPORT request to {reportServiceName} service, with parameters: {reportParameters}");

                IExecutor executor = CoCreateInstanceInProc.Create<IExecutor>(CLSID_Executor);
                IRequest request = executor.CreateRequest(reportServiceName, reportParameters);
                request.HttpMethod = HttpMethod_t.HttpMethod_GET;
                InjectOpenTracingHeaders(request, _parentSpan);
                // The resulting header is the two workbook types joined by ", ", followed by ",
                // application/json".
                request.SetHeader("Accept", string.Join(", ", ExcelMimeTypes) + ", application/json");
                request.SetAllowResync(false);
                request.Timeout = Settings.Timeout(reportServiceName);

                // A deadline of 0 leaves this as an ordinary request. Any positive value enables
                // long-running mode, passing the fixed values 10000 and 60000 along with it.
                uint longRunningDeadline = Settings.LongRunningDeadline(reportServiceName);
                if (longRunningDeadline > 0)
                {
                    request.EnableLongRunningRequest(longRunningDeadline, 10000U, 60000U);
                }

                BelreVo.Interop.DataService.IResponse response = await ExecuteRequestAsync(executor, request, token).ConfigureAwait(false);

                // Any unsuccessful reply becomes AlvatecReportServiceFailureException. Its message
                // carries the service name, the request key, the status, and either the body or
                // the status text.
                if (!response.RequestSucceeded())
                {
                    throw new AlvatecReportServiceFailureException(reportServiceName, response);
                }

                // Workbook replies skip all string handling and are passed on as raw bytes.
                if (IsExcelContent(response))
                {
                    return new ReportBinaryDataReceiver(response.DataAsBinary, table, token, _parentSpan);
                }
                
                var respStr = response.DataAsString;
                // A reply wrapped in the standard data hub envelope is replaced by its inner
                // content; any other reply is used as received.
                if (CydaDexUtilities.TryParseStandardDataHubResponse(respStr, out string unwrappedResponse))
                {
                    respStr = unwrappedResponse;
                }

                return new ReportJsonDataReceiver(respStr, table, token, _parentSpan);
            }
            catch (AggregateException ex)
            {
                // Unwrap and re-throw the inner exception.
                throw ex.InnerException;
            }
        }

        /// <summary>
        /// A failure while reading the header is logged and reported as false, so such a reply
        /// continues down the JSON path instead of failing.
        /// </summary>
        private bool IsExcelContent(IResponse response)
        {
            try
            {
                return ExcelMimeTypes.Contains(response.GetHeaderValue("Content-Type"));
            }
            catch (Exception ex)
            {
                Log.Error(ex);
                return false;
            }
        }

        /// <summary>
        /// Runs synchronously by blocking on the request through ExecuteRequest. Returning from
        /// that call means Online. Status 483 maps to NotAuthenticated. Any other exception,
        /// including cancellation and a failed status, maps to UnknownFailReason. A 472 reply does
        /// not throw in ExecuteRequest, so it also counts as Online.
        /// </summary>
        internal static ServiceStatus HealthCheck(CancellationToken token)
        {
            ServiceStatus returnStatus = ServiceStatus.UnknownStatus;
            try
            {
                IExecutor executor = CoCreateInstanceInProc.Create<IExecutor>(CLSID_Executor);
                IRequest request = executor.CreateRequest(CydaDexServiceName, HealthCheckEndpoint);
                request.HttpMethod = HttpMethod_t.HttpMethod_GET;
                request.SetAllowResync(true);

                ExecuteRequest(request, executor, token);

                returnStatus = ServiceStatus.Online;

            }
            catch (NotAuthenticatedException ex)
            {
                returnStatus = ServiceStatus.NotAuthenticated;
                Log.Error("Service health check failed because user is not authenticated", ex);
            }
            catch (Exception ex)
            {
                returnStatus = ServiceStatus.UnknownFailReason;
                Log.Error("Service health check failed due to unknown reason", ex);
            }
            return returnStatus;
        }

        #region Debugging

        // the UniqueID is used to increment the count of diagnostics
        // this will give you more debugging information about the diagnostics
        private static int uniqueId;

        private static void DumpRequest(CydaDexRequestV1 table)
        {
            DumpDiagnosticJson(table.ToString(), "request");
        }

        private static void DumpResponse(Package chunk)
        {
            DumpDiagnosticJson(chunk.ToString(), "response");
        }

        private static void DumpResponse(StachPackage package)
        {
            string json = package.Package?.ToString() ?? package.RowOrganizedPackage?.ToString();
            DumpDiagnosticJson(json, "response");
        }

        /// <summary>
        /// Nothing is written unless DebugDumpPath names a folder that already exists. Write errors
        /// are logged and swallowed, so they never reach the background tasks that call this.
        /// </summary>
        private static void DumpDiagnosticJson(string json, string dumpType)
        {
            try
            {
                string dumpDir = Settings.DebugDumpPath;
                if (dumpDir == null || !Directory.Exists(dumpDir))
                    return;

                // The counter is incremented with Interlocked, so concurrent dumps get distinct
                // numbers. Two dumps in the same millisecond therefore still get different file
                // names: local time to the millisecond, then the counter, then the dump type.
                int uniqueIdInt = Interlocked.Increment(ref uniqueId);
                string fileName = $"{DateTime.Now.ToString("MM-dd_HH.mm.ss.fff")}.{uniqueIdInt}-{dumpType}.json";
                dumpDir = Path.Combine(dumpDir, fileName);
                File.WriteAllText(dumpDir, json);
            }
            catch (Exception ex)
            {
                Log.Error("Debug log failure", ex);
            }
        }

        #endregion
        #region Unified CYDADEX/FDSREPORT helper routines

        /// <summary>
        /// The token is checked before sending, so an already-cancelled call never reaches the
        /// executor. Blocking on Result wraps failures in AggregateException; unwrapping it lets
        /// callers see the original exception type.
        /// </summary>
        private static BelreVo.Interop.DataService.IResponse ExecuteRequest(IRequest request, IExecutor executor, CancellationToken token)
        {
            token.ThrowIfCancellationRequested();

            BelreVo.Interop.DataService.IResponse response;

            try
            {
                response = ExecuteRequestAsync(executor, request, token).Result;
            }
            catch (AggregateException ex)
            {
                // Unwrap and re-throw the inner exception.
                throw ex.InnerException;
            }

            // The authentication check runs first, so status 483 becomes NotAuthenticatedException
            // instead of a generic failure.
            if (CouldNotAuthenticate(response))
            {
                throw new NotAuthenticatedException();
            }

            // A not-ready reply (472) is returned without error even though it does not count as
            // succeeded.
            if (!ResponseNotReady(response) && !response.RequestSucceeded())
            {
                throw new Exception(FailureMessage(response));
            }

            return response;
        }

        private static bool CouldNotAuthenticate(IResponse response)
        {
            // This is the only status code treated as an authentication failure.
            return response.StatusCode == 483u;
        }

        private static bool ResponseNotReady(IResponse response)
        {
            // The receiver responds to this code by waiting and retrying the same path.
            return response.StatusCode == 472u;
        }

        private static string FailureMessage(IResponse response)
        {
            string requestKey = "X-DataDirect-Request-Key";
            // The request-key header value is included so a failed call can be identified.
            return $"TORVOZO request to CYDADEX service failed. Code: {response.StatusCode} Request-key: {response.GetHeaderValue(requestKey)}";
        }

        #endregion

        #region POST /table/request

        /// <summary>
        /// Labels, currency and audit mode are always set. Calendar, report format, date alignment
        /// and additional options are copied only when the formula has user-specified key/value
        /// options, and even then only when the value is non-null.
        /// </summary>
        internal static CydaDexRequestV1 GetRequestForTable(IProcessedTable table)
        {
            var request = new CydaDexRequestV1
            {
                CydadexRequestVersion = CydaDexRequestProtoVersion,
                Ids = GetIdentifiersData(table),
                Fields = GetFieldsData(table),
                GlobalParameters = new GlobalParameters
                {
                    General = new Cydadex.Proto.General.Parameters()
                },
            };

            var options = table.TableOptions;

            request.GlobalParameters.LabelsOn = options.AnyLabelsOn;
            request.GlobalParameters.General.Currency = options.Currency;

            // Audit mode is true only for the AuditableCydaDex formula type.
            request.GlobalParameters.InAuditMode = table.Formula.Type == TableFormulaType.AuditableCydaDex;

            if (table.Formula.HasUserSpecifiedKeyValueOptions)
            {
                if (options.Calendar != null)
                {
                    request.GlobalParameters.General.Calendar = options.Calendar;
                }

                if (options.ReportFormat != null)
                {
                    // The cast relies on the option's numeric values matching those of the proto
                    // enum.
                    request.GlobalParameters.General.ReportFormat = (Cydadex.Proto.General.Parameters.Types.ReportFormat)options.ReportFormat;
                }

                if (options.DateAlignment != null)
                {
                    request.GlobalParameters.DateAlignment = (GlobalParameters.Types.DateAlignment)options.DateAlignment;
                }

                if (options.HasAdditionalOptions)
                {
                    request.GlobalParameters.General.Options.Add(options.AdditionalOptions);
                }
            }

            // The repeated proto field is read-only, so items are added to it rather than
            // assigned.
            request.DimensionParameters.AddRange(GetItemParameters(table));

            Task.Run(() => DumpRequest(request));

            return request;
        }

        /// <summary>
        /// A Set input sends only the set name; any other input sends each input item as its
        /// ToString text. The direction comes from the identifiers axis.
        /// </summary>
        public static DimensionSpec GetIdentifiersData(IProcessedTable table)
        {
            DimensionSpec idsData = new DimensionSpec();
            idsData.Direction = GetDirectionFromTableAxis(table.IdentifiersAxis);
            if (table.Formula.Identifiers.Type == DynamicInput.InputType.Set)
            {
                idsData.Set = table.Formula.Identifiers.Set;
            }
            else
            {
                idsData.Values.AddRange(table.IdentifiersInputData.Select(m => m.ToString()));
            }

            return idsData;
        }

        /// <summary>
        /// This mirrors GetIdentifiersData for the data items, taking its direction from the
        /// data-items axis.
        /// </summary>
        private static DimensionSpec GetFieldsData(IProcessedTable table)
        {
            DimensionSpec fieldsData = new DimensionSpec();
            fieldsData.Direction = GetDirectionFromTableAxis(table.DataItemsAxis);

            if (table.Formula.DataItems.Type == DynamicInput.InputType.Set)
            {
                fieldsData.Set = table.Formula.DataItems.Set;
            }
            else
            {
                fieldsData.Values.AddRange(table.DataItemsInputData.Select(m => m.ToString()));
            }

            return fieldsData;
        }

        private static IEnumerable<ItemParameters> GetItemParameters(IProcessedTable table)
        {
            // The backend expects an ordered list of indexes, so the parameters are built in a loop

            List<ItemParameters> parameters = new List<ItemParameters>();

            // One ItemParameters is built per InputOptions key, in the order the keys enumerate.
            // Each gets its index and the options-axis direction, and only its non-null options
            // are copied.
            foreach (int index in table.InputOptions.Keys)
            {
                ItemParameters parms = new ItemParameters();

                parms.Index = (uint)index;
                parms.Direction = GetDirectionFromTableAxis(table.OptionsAxis);
                parms.General = new Cydadex.Proto.General.Parameters();

                var options = table.InputOptions[index];
                if (options.Date != null)
                {
                    parms.General.Date = options.Date;
                }
                if (options.Calendar != null)
                {
                    parms.General.Calendar = options.Calendar;
                }
                if (options.Currency != null)
                {
                    parms.General.Currency = options.Currency;
                }
                if (options.ReportFormat != null)
                {
                    parms.General.ReportFormat = (Cydadex.Proto.General.Parameters.Types.ReportFormat)options.ReportFormat;
                }
                if (options.AdditionalOptions != null)
                {
                    parms.General.Options.Add(options.AdditionalOptions);
                }

                parameters.Add(parms);
            }

            return parameters;
        }

        /// <summary>
        /// TableAxis.X maps to 0; every other axis maps to 1.
        /// </summary>
        private static uint GetDirectionFromTableAxis(TableAxis direction)
        {
            const uint Array = 0;
            const uint Input = 1;

            return direction == TableAxis.X ? Array : Input;
        }

        #endregion

        #region // Dispatching requests to the DataDirect Executor //

        /// <summary>
        /// The executor reports completion through OnResponseReceived on the completion source. If
        /// the token fires, the task is cancelled and, unless a response is already ready, the
        /// executor request is cancelled too. Because both sides use Try*, whichever of response or
        /// cancellation comes first wins and the later one is ignored. A null token means no
        /// cancellation hook is registered.
        /// </summary>
        private static Task<IResponse> ExecuteRequestAsync(IExecutor executor, IRequest request, CancellationToken? token)
        {
            var tcs = new ReceiverCallbackTaskCompletionSource();
            IReceiver receiver = executor.AsyncExecute(request, tcs);
            token?.Register(() =>
            {
                tcs.Cancel();
                if (!receiver.IsResponseReady())
                    receiver.CancelRequest();
            });
            return tcs.Task;
        }

        /// <summary>
        /// Adapts the executor's callback interface to a Task so requests can be awaited.
        /// </summary>
        class ReceiverCallbackTaskCompletionSource : IReceiverCallback
        {
            private TaskCompletionSource<IResponse> tcs = ThreadUtils.CreateSafeTaskCompletionSource<IResponse>();

            public Task<IResponse> Task { get { return tcs.Task; } }

            // IReceiverCallback interface implementation
            public void OnResponseReceived(IResponse response)
            {
                tcs.TrySetResult(response);
            }

            public void Cancel()
            {
                tcs.TrySetCanceled();
            }
        }

        /// <summary>
        /// The parent span must not be null, because its context is read directly.
        /// </summary>
        private static void InjectOpenTracingHeaders(IRequest request, ISpan parentSpan)
        {
            var headers = parentSpan.Context.GenerateOpenTracingHeaders();
            foreach (var header in headers)
            {
                request.SetHeader(header.Key, header.Value);
            }
        }

        #endregion

        #region // Table Data Receivers //

        /// <summary>
        /// Base receiver for the chained path. The report receivers derive from it but pass an
        /// empty id and path and override ReceiveDataAsync.
        /// </summary>
        public class TableDataReceiver
        {
            protected readonly CancellationToken _token;
            protected readonly string _responsePath;
            protected readonly ISpan _parentSpan;

            public IProcessedTable Table { get; }
            public string RequestId { get; }

            public TableDataReceiver(IProcessedTable table, string requestId, string responsePath, CancellationToken token, ISpan parentSpan)
            {
                Table = table;
                RequestId = requestId;
                _responsePath = responsePath;
                _token = token;
                _parentSpan = parentSpan;
            }

            /// <summary>
            /// Each hop sends a GET for the current path. A 472 reply waits 500 ms, cancellable by
            /// the token, and retries the same path; any other failure throws. A successful hop
            /// parses the chunk, stores it and moves on to Next-Response-Path until that header is
            /// empty. For example, path A returning a chunk that points to B, then B answering 472
            /// once and then a final chunk, takes three GETs and yields two chunks. There is no
            /// retry cap on not-ready replies; only the token stops them.
            /// </summary>
            public virtual async Task<TableHolder> ReceiveDataAsync()
            {
                _logger.Log("ReceiveChainedData begin: " + Table.Formula.Tag);

                List<StachPackage> chunksReceived = new List<StachPackage>();

                // One executor serves every GET in the chain.
                IExecutor executor = CoCreateInstanceInProc.Create<IExecutor>(CLSID_Executor);

                string nextResponsePath = _responsePath;
                while (!string.IsNullOrEmpty(nextResponsePath))
                {
                    IRequest request = executor.CreateRequest(CydaDexServiceName, nextResponsePath);
                    request.HttpMethod = HttpMethod_t.HttpMethod_GET;

                    InjectOpenTracingHeaders(request, _parentSpan);

                    request.SetHeader("Accept", "application/x-protobuf");
                    request.SetAllowResync(false);

                    IResponse response = await ExecuteRequestAsync(executor, request, _token).ConfigureAwait(false);

                    if (ResponseNotReady(response))
                    {
                        await Task.Delay(500, _token).ConfigureAwait(false);
                        continue;
                    }

                    if (!response.RequestSucceeded())
                    {
                        throw new Exception(FailureMessage(response));
                    }

                    Package chunk = Package.Parser.ParseFrom((byte[])response.DataAsBinary);
                    if (chunk == null)
                    {
                        throw new Exception($"Unable to deserialize chunk Stach package");
                    }

                    Task.Run(() => DumpResponse(chunk));

                    // The event is raised synchronously after the chunk is stored, so a slow
                    // handler delays the next request.
                    nextResponsePath = response.GetHeaderValue("Next-Response-Path");
                    chunksReceived.Add(new StachPackage(chunk));

                    // Publish that a chunk was received
                    RaiseChunkReceived(new ChunkReceivedEventArgs(Table, chunk));
                }

                return new TableHolder(chunksReceived);
            }

            #region Receive Events

            /// <summary>
            /// Raised when a chunk arrives from the server. Handling this event is optional.
            /// </summary>
            public event EventHandler<ChunkReceivedEventArgs> ChunkReceived;

            protected void RaiseChunkReceived(ChunkReceivedEventArgs e)
            {
                ChunkReceived?.Invoke(this, e);
            }

            public class ChunkReceivedEventArgs : EventArgs
            {
                public ChunkReceivedEventArgs(IProcessedTable table, Package data)
                {
                    this.Table = table;
                    this.Data = data;
                }

                public IProcessedTable Table { get; }

                public Package Data { get; }
            }
            #endregion

        }

        /// <summary>
        /// The data is already in memory, so ReceiveDataAsync completes at once and never raises
        /// ChunkReceived.
        /// </summary>
        public class ReportBinaryDataReceiver : TableDataReceiver
        {
            private readonly Array _tableBytes;

            public ReportBinaryDataReceiver(Array tableBytes, IProcessedTable table, CancellationToken token, ISpan parentSpan) 
                : base(table, "", "", token, parentSpan)
            {
                _tableBytes = tableBytes;
            }

            public override Task<TableHolder> ReceiveDataAsync()
            {
                return Task.FromResult(TableHolder.CreateFromBytes(_tableBytes));
            }
        }

        /// <summary>
        /// The JSON is parsed again on every call to ReceiveDataAsync, and ChunkReceived is never
        /// raised.
        /// </summary>
        public class ReportJsonDataReceiver : TableDataReceiver
        {
            private readonly string _tableJson;

            public ReportJsonDataReceiver(string tableJson, IProcessedTable table, CancellationToken token, ISpan parentSpan) 
                : base(table, "", "", token, parentSpan)
            {
                _tableJson = tableJson;
            }

            public override Task<TableHolder> ReceiveDataAsync()
            {
                // The method is not async, so a parse error is thrown directly to the caller
                // rather than returned as a faulted task.
                StachPackage package = StachPackage.CreateFromJson(_tableJson);
                Task.Run(() => DumpResponse(package));

                return Task.FromResult(new TableHolder(new List<StachPackage>{ package }));
            }
        }
        #endregion

        public enum ServiceStatus
        {
            UnknownStatus = 0, // This is the default value
            Online = 1,
            NotAuthenticated = 2,
            UnknownFailReason = 3, // failed for unknown reason
        }

        #region // Exceptions //

        /// <summary>
        /// Thrown by ExecuteRequest for status 483 and caught by HealthCheck.
        /// </summary>
        public class NotAuthenticatedException : Exception
        {
            private const string DefaultMessage = "User not authenticated.";

            public NotAuthenticatedException() : base(DefaultMessage) { }

            public NotAuthenticatedException(string message) : base(message) { }

            public NotAuthenticatedException(string message, Exception inner) : base(message, inner) { }

            protected NotAuthenticatedException(SerializationInfo info, StreamingContext context) : base(info, context) { }
        }

        /// <summary>
        /// The exception message is a fixed prefix plus the server's message. The raw code is kept
        /// privately and exposed only through the range check.
        /// </summary>
        public class CydaDexServiceFailureException : Exception
        {
            private uint _ErrorCode;
            private string _ErrorMessage;

            public CydaDexServiceFailureException(uint errorCode, string errorMessage)
                : base(GenerateClientError(errorMessage))
            {
                _ErrorCode = errorCode;
                _ErrorMessage = errorMessage;
            }

            private bool CodeInClientFriendlyRange(uint code)
            {
                // Range set aside for cydadex-proxy to communicate messages to the client.
                return 11000 <= code && code < 12000;
            }

            public bool MessageCanBeSetIntoExcel()
            {
                return CodeInClientFriendlyRange(_ErrorCode);
            }

            private static string GenerateClientError(string errorMessage)
            {
                return "Refresh failed to complete due to an error: " + errorMessage;
            }
        }

        public class AlvatecReportServiceFailureException : Exception
        {
            
            public AlvatecReportServiceFailureException(string serviceName, BelreVo.Interop.DataService.IResponse response) 
                : base(BuildErrorMessage(serviceName, response))
            {
            }

            /// <summary>
            /// Example result: "Request to service 's' failed (request-key: k). Code: 500,
            /// &lt;body&gt;". The body is preferred over the status text, and if both are empty
            /// nothing follows the code.
            /// </summary>
            private static string BuildErrorMessage(string serviceName, IResponse response)
            {
                var requestInstance = "(request-key: " + response.GetHeaderValue("X-DataDirect-Request-Key") + ")";

                var message = $"Request to service '{serviceName}' failed {requestInstance}. Code: {response.StatusCode}";
                if (!string.IsNullOrEmpty(response.DataAsString) || !string.IsNullOrEmpty(response.StatusText))
                {
                    message += ", ";
                    message += !string.IsNullOrEmpty(response.DataAsString) ? response.DataAsString : response.StatusText;
                }

                return message;
            }
        }

        #endregion
    }
}
