/*
 * Runs the rest of the interceptor chain inside a Polly policy. The policy's own cancellation
 * token is handed to the next delegate, so a timeout policy can cancel the call and a retry policy
 * can run it again. Polly timeout rejections surface as RequestTimeoutException; all other
 * exceptions pass through unchanged.
 */
using System.Threading.Tasks;
using BelreVo.Office.Productivity.Core.DataService.Exceptions;
using BelreVo.Interop.DataService;
using Polly;
using Polly.Timeout;
using CancellationToken = System.Threading.CancellationToken;

namespace BelreVo.Office.Productivity.Core.DataService.Interceptors
{
    internal class PollyInterceptor : IDataServiceInterceptor
    {
        private readonly AsyncPolicy<IResponse> _policy;

        public PollyInterceptor(AsyncPolicy<IResponse> policy)
        {
            _policy = policy;
        }

        public async Task<IResponse> InvokeAsync(RequestContext context, RequestDelegate next, CancellationToken cancellationToken)
        {
            try
            {
                return await _policy.ExecuteAsync(
                    pollyToken => next(context, pollyToken),
                    cancellationToken);
            }
            catch (TimeoutRejectedException ex)
            {
                throw new RequestTimeoutException(
                    "The DataService request did not complete within the specified timeout.", ex
                );
            }
        }
    }
}
