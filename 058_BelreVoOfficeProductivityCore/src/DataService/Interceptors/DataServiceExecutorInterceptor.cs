/*
 * Final link of every chain the builder produces: it sends the request through the IExecutor and
 * never calls next. A null response becomes an InvalidOperationException. A 483 status becomes a
 * LimaAuthenticationException whose message names the service, the status code and the response's
 * request-key header. Every other status code, error codes included, is returned unchanged for
 * callers to handle.
 */
using System;
using System.Threading.Tasks;
using BelreVo.Interop.DataService;
using BelreVo.Office.Productivity.Core.DataService.Exceptions;
using DMUtilities;
using CancellationToken = System.Threading.CancellationToken;

namespace BelreVo.Office.Productivity.Core.DataService.Interceptors
{
    internal class DataServiceExecutorInterceptor : IDataServiceInterceptor
    {
        private const uint NoAuthTokenStatusCode = 483;

        private readonly IExecutor _executor;

        public DataServiceExecutorInterceptor(IExecutor executor)
        {
            _executor = executor;
        }

        public async Task<IResponse> InvokeAsync(RequestContext context, RequestDelegate next, CancellationToken cancellationToken)
        {
            // Resync is switched off on the request before every execution.
            context.Request.SetAllowResync(false);

            IResponse response = await _executor.ExecuteAsync(context.Request, cancellationToken);

            if (response == null)
            {
                throw new InvalidOperationException("No response received");
            }
            
            if (IsDirectDataTokenFailure(response))
            {
                string message = FailureMessage(context.Request, response);

                // The thrown message embeds FailureMessage's text after a fixed prefix, so the
                // request key is available for tracing the failed call.
                throw new LimaAuthenticationException($"Authentication issue (failure with fetching data direct token): {message}");
            }

            return response;
        }

        private static bool IsDirectDataTokenFailure(IResponse response)
        {
            return response.StatusCode == NoAuthTokenStatusCode;
        }

        private static string FailureMessage(IRequest request, IResponse response)
        {
            return $"TORVOZO request to {request.ServiceName} failed. " +
                   $"Code: {response.StatusCode} Request-key: {response.GetHeaderValue("X-DataDirect-Request-Key")}";
        }
    }
}
