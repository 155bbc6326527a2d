/*
 * Logs the start, duration and outcome of each data service call around the rest of the pipeline.
 * Every log line is tagged with the request ID header, service name, HTTP method and resource
 * location. Successful calls log elapsed milliseconds and response body length. Failures log the
 * exception and rethrow it.
 */
using System.Diagnostics;
using System.Threading;
using System.Threading.Tasks;
using EvtaTra.Utilities;
using BelreVo.Interop.DataService;
using BelreVo.Office.Productivity.Core.DataService;
using BelreVo.Office.Productivity.Core.DataService.Extensions;

namespace BelreVo.Office.Productivity.Core.Clients.SharePointOnline.Interceptors
{
    public class SharePointOnlineLoggingInterceptor : IDataServiceInterceptor
    {
        public async Task<IResponse> InvokeAsync(RequestContext context, RequestDelegate next, CancellationToken cancellationToken)
        {
            Logger.LogInfo($"Starting data service call - {RequestInformation(context.Request)}");

            // Track the time taken to perform the request.
            Stopwatch timer = Stopwatch.StartNew();

            try
            {
                IResponse response = await next(context, cancellationToken);

                // The timer is stopped only on the success path, so failures are logged without a
                // duration. The length logged next counts the characters of DataAsString, and a
                // null body is shown as 0.
                timer.Stop();

                // Only the response body length is written to the log on success.
                Logger.LogInfo($"The data service request completed in {timer.ElapsedMilliseconds} ms - " +
                               $"{RequestInformation(context.Request)}" +
                               $", response length: {response.DataAsString?.Length ?? 0}");
                return response;
            }
            // Log about exceptions and rethrow them.
            catch (System.Exception exception)
            {
                Logger.LogError("The SharePoint Online request threw an exception - " +
                                $"{RequestInformation(context.Request)}", exception);
                // A bare throw keeps the original exception and stack trace for the caller.
                throw;
            }
        }

        // Show request ID for debugging.
        private static string RequestInformation(IRequest request)
        {
            // The header lookup ignores case, so any casing of the request ID header matches. If
            // the header is absent, requestId stays null and prints as empty.
            request.GetHeadersDictionary(System.StringComparer.OrdinalIgnoreCase)
                .TryGetValue(SharePointOnlineConfig.RequestIdHeaderName, out string requestId);

            return $@"request ID: {requestId}, service name: {request.ServiceName}, method: {request.HttpMethod.ToShortName()}, location: {request.ResourceLocation}";
        }
    }
}
