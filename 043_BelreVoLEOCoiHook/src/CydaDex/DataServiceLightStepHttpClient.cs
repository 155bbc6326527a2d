/*
 * Sends LightStep span reports through an in-process data-service executor to the
 * "lightstep-proxy" service, rather than posting them straight to the satellite URL. FromOptions
 * builds the satellite URL and wraps a stock LightStepHttpClient, which is used here only for
 * Translate. SendReport builds a POST request and encodes the report as JSON or binary protobuf
 * according to the Transport flags. It then awaits a task that the executor's callback completes,
 * turns an unsuccessful response into an exception, and parses the reply in the same encoding.
 * Every failure is logged and rethrown to the caller.
 */
using System;
using System.Diagnostics.CodeAnalysis;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using BelreVo.Interop.DataService;
using BelreVo.Utilities.Atlas;
using Google.Protobuf;
using LightStep;
using LightStep.Collector;

namespace BelreVo.LEO.CoiHook.CydaDex
{
    /// <summary>
    /// LightStep HTTP client that uses the data service to send usage logs to a satellite
    /// </summary>
    internal class DataServiceLightStepHttpClient : ILightStepHttpClient
    {
        /// <summary>
        /// Bridges the executor's callback style to a Task: OnResponseReceived completes the task
        /// and Cancel cancels it. Because both use TrySet*, whichever happens first wins and any
        /// later call is ignored.
        /// </summary>
        private class ReceiverCallbackTaskCompletionSource : IReceiverCallback
        {
            private readonly TaskCompletionSource<IResponse> tcs =
                ThreadUtils.CreateSafeTaskCompletionSource<IResponse>();

            void IReceiverCallback.OnResponseReceived(IResponse response) => tcs.TrySetResult(response);

            public Task<IResponse> Task => tcs.Task;

            public void Cancel() => tcs.TrySetCanceled();
        }

        private class LogToAtlas
        {
            internal void Debug(string msg) => Log.Debug(msg);
            internal void WarnException(string msg, Exception ex) => Log.Warn(msg, ex);
        }

        /// <summary>
        /// Status code that ThrowOnFailure maps to OperationCanceledException, so SendReport's
        /// cancellation catch logs it as a timeout instead of a generic failure.
        /// </summary>
        private const uint TimedOutStatusCode = 170;

        private static readonly LogToAtlas _logger = new LogToAtlas();

        private readonly Options _options;

        private readonly string _url;

        private readonly LightStepHttpClient _base;

        /// <summary>
        /// Initialize a new instance of <see cref="DataServiceLightStepHttpClient"/>
        /// according to provided options.
        /// </summary>
        /// <param name="options"><see cref="Options"/> to configure this <see cref="DataServiceLightStepHttpClient"/></param>
        public static DataServiceLightStepHttpClient FromOptions(Options options)
        {
            var protocol = options.Satellite.UsePlaintext ? "http" : "https";
            var satellite = $"{protocol}://{options.Satellite.SatelliteHost}:{options.Satellite.SatellitePort}/{LightStepConstants.SatelliteReportPath}";
            return new DataServiceLightStepHttpClient(satellite, options);
        }

        private DataServiceLightStepHttpClient(string url, Options options)
        {
            _url = url;
            _options = options;
            // The wrapped stock client is used only by Translate; reports are sent through the
            // executor instead.
            _base = new LightStepHttpClient(url, options);
        }

        /// <summary>
        /// For test only.
        /// </summary>
        internal string StringRequest(ReportRequest report)
        {
            // formatDefaultValues true makes the JSON include fields that hold default values such
            // as 0 or empty, instead of leaving them out.
            var formatter = new JsonFormatter(new JsonFormatter.Settings(formatDefaultValues: true));
            return formatter.Format(report);
        }

        /// <summary>
        /// For test only.
        /// </summary>
        internal byte[] BinaryRequest(ReportRequest report)
        {
            return report.ToByteArray();
        }

        /// <summary>
        /// For test only.
        /// </summary>
        internal void AddContentToRequest(ReportRequest report, IRequest request)
        {
            string contentType;
            // Transport is a flag set, so any JsonProto bit selects JSON; otherwise binary
            // protobuf is used. SendReport repeats the same test to choose how it parses the
            // reply.
            if ((_options.Transport & TransportOptions.JsonProto) != 0)
            {
                contentType = "application/json";
                request.Data = Encoding.UTF8.GetBytes(StringRequest(report));
            }
            else
            {
                contentType = "application/octet-stream";
                request.Data = BinaryRequest(report);
            }
            request.SetHeader("Accept", contentType);
            request.SetHeader("Content-Type", contentType);
        }

        /// <inheritdoc />
        [ExcludeFromCodeCoverage]
        public async Task<ReportResponse> SendReport(ReportRequest report)
        {
            // A new executor instance is created in-process on every call, and the request goes to
            // the "lightstep-proxy" service path, not to the satellite URL built in FromOptions.
            var executor = CoCreateInstanceInProc.Create<IExecutor>(
                typeof(ExecutorClass).GUID);
            var request = executor.CreateRequest("lightstep-proxy", "/api/v2/reports");
            request.HttpMethod = HttpMethod_t.Post;
            request.SetAllowResync(false);
            // ReportTimeout is converted to whole milliseconds; for example, 30 seconds becomes
            // 30000.
            request.Timeout = (uint)_options.ReportTimeout.TotalMilliseconds;
            request.SetHeader("Lightstep-Access-Token", report.Auth.AccessToken);
            AddContentToRequest(report, request);

            try
            {
                // A null token means no cancellation callback is registered, so this task ends
                // only when the executor delivers a response.
                var response = await ExecuteRequestAsync(executor, request, null);
                ThrowOnFailure(response);
                // The body is parsed in the same encoding the request asked for in its Accept
                // header.
                var result = (_options.Transport & TransportOptions.JsonProto) != 0
                    ? ReportResponse.Parser.ParseJson(Encoding.UTF8.GetString((byte[])response.DataAsBinary))
                    : ReportResponse.Parser.ParseFrom((byte[])response.DataAsBinary);
                _logger.Debug($"Report HTTP Response {response.StatusCode}");
                return result;
            }
            catch (Exception ex) when (ex is TaskCanceledException || ex is OperationCanceledException)
            {
                _logger.WarnException("Timed out sending report to satellite", ex);
                throw;
            }
            catch (Exception ex)
            {
                _logger.WarnException("Exception caught while sending report", ex);
                throw;
            }
        }

        private void ThrowOnFailure(IResponse response)
        {
            // An unsuccessful response becomes an exception whose message carries the status code
            // and the request key, taken from the response headers by FailureMessage.
            if (!response.RequestSucceeded())
            {
                FailureMessage(response);
                if (response.StatusCode == TimedOutStatusCode)
                {
                    throw new OperationCanceledException(FailureMessage(response, "timed out"));
                }
                else
                {
                    throw new Exception(FailureMessage(response));
                }
            }
        }

        private static string FailureMessage(IResponse response, string resultText = "failed")
        {
            return $"Submission to lightstep-proxy service {resultText}. Code: {response.StatusCode} Request-key: {response.GetHeaderValue("X-DataDirect-Request-Key")}";
        }

        /// <summary>
        /// Execute a <see cref="IRequest"/> asynchronous with cancelation token support
        /// </summary>
        /// <param name="executor">the <see cref="IExecutor"/></param>
        /// <param name="request">the <see cref="IRequest"/></param>
        /// <param name="token">the <see cref="CancellationToken"/></param>
        /// <returns>a <see cref="Task{IResponse}"/></returns>
        private static Task<IResponse> ExecuteRequestAsync(IExecutor executor, IRequest request, CancellationToken? token)
        {
            var tcs = new ReceiverCallbackTaskCompletionSource();
            var receiver = executor.AsyncExecute(request, tcs);

            // On cancellation the task is canceled first, and the in-flight request is canceled
            // only if no response has arrived yet.
            token?.Register(() =>
            {
                tcs.Cancel();

                if (!receiver.IsResponseReady())
                {
                    receiver.CancelRequest();
                }
            });

            return tcs.Task;
        }

        #pragma warning disable CS1591

        /// <summary>
        /// Converting spans into a ReportRequest is left entirely to the stock LightStep client.
        /// </summary>
        public ReportRequest Translate(ISpanRecorder spanBuffer) => _base.Translate(spanBuffer);

        #pragma warning restore CS1591
    }
}
