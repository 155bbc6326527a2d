/*
 * Throws SharePointOnlineServiceException carrying the status code for any response that
 * RequestSucceeded rejects. A response passed back through this interceptor has therefore passed
 * that check.
 */
using System;
using System.Threading;
using System.Threading.Tasks;
using BelreVo.Interop.DataService;
using BelreVo.Office.Productivity.Core.DataService;
using BelreVo.Office.Productivity.Core.DataService.Exceptions;

namespace BelreVo.Office.Productivity.Core.Clients.SharePointOnline.Interceptors
{
    public class SharePointOnlineUnsuccessfulResponseInterceptor : IDataServiceInterceptor
    {
        public async Task<IResponse> InvokeAsync(RequestContext context, RequestDelegate next, CancellationToken cancellationToken)
        {
            IResponse response = await next(context, cancellationToken);

            if (!response.RequestSucceeded())
            {
                // The raw status code is cast to HttpStatusCode, and no inner exception is
                // supplied.
                throw new SharePointOnlineServiceException($"The response code does not indicate success: {response.StatusCode}", null, (System.Net.HttpStatusCode)response.StatusCode);
            }

            return response;
        }
    }
}
