/*
 * Wraps the rest of the pipeline. When the user closes the sign-in window, MSAL raises an
 * authentication-canceled error, and this interceptor turns it into
 * SharePointOnlineAuthenticationCanceledException. All other exceptions and every response pass
 * through untouched.
 */
using System.Threading;
using System.Threading.Tasks;
using BelreVo.Interop.DataService;
using BelreVo.Office.Productivity.Core.Clients.SharePointOnline.Exceptions;
using BelreVo.Office.Productivity.Core.DataService;
using Microsoft.Identity.Client;

namespace BelreVo.Office.Productivity.Core.Clients.SharePointOnline.Interceptors
{
    public class SharePointOnlineExceptionHandlerInterceptor : IDataServiceInterceptor
    {
        public async Task<IResponse> InvokeAsync(RequestContext context, RequestDelegate next, CancellationToken cancellationToken)
        {
            try
            {
                return await next(context, cancellationToken);
            }
            // The sign-in window closing can cause an MSAL exception to be thrown.
            catch (MsalException exception) when (exception.ErrorCode == MsalError.AuthenticationCanceledError)
            {
                // Only this one error code is translated, and the MSAL exception is kept as the
                // inner exception.
                throw new SharePointOnlineAuthenticationCanceledException("The interactive window to sign into the SharePoint Online service was canceled.", exception);
            }
        }
    }
}
