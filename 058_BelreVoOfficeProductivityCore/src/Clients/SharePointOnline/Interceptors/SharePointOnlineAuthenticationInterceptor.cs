/*
 * Attaches a SharePoint Online access token from the token manager to each request, then hands the
 * request on to the next step of the pipeline. A request can be marked silent in its context
 * items. For a silent request there is no interactive fallback, and an MSAL demand for user
 * interaction becomes SharePointOnlineAuthenticationCanceledException.
 */
using System.Threading;
using System.Threading.Tasks;
using BelreVo.Interop.DataService;
using BelreVo.Office.Productivity.Core.Clients.SharePointOnline.Exceptions;
using BelreVo.Office.Productivity.Core.Clients.SharePointOnline.Services;
using BelreVo.Office.Productivity.Core.DataService;
using Microsoft.Identity.Client;

namespace BelreVo.Office.Productivity.Core.Clients.SharePointOnline.Interceptors
{
    internal class SharePointOnlineAuthenticationInterceptor : IDataServiceInterceptor
    {
        private readonly IMicrosoftIdentityTokenManager _tokenManager;

        public SharePointOnlineAuthenticationInterceptor(IMicrosoftIdentityTokenManager tokenManager) => _tokenManager = tokenManager;

        public async Task<IResponse> InvokeAsync(RequestContext context, RequestDelegate next, CancellationToken cancellationToken)
        {
            // For silent SharePoint Online requests, don't allow interactive fallback.
            bool isSilentRequest = context.Items.TryGetValue(SharePointOnlineConfig.SilentAuthenticationRequestItemKey, out object value) && value is true;

            string token;
            try
            {
                token = await _tokenManager.AcquireAccessTokenAsync(allowInteractiveFallback: !isSilentRequest, cancellationToken: cancellationToken);
            }
            catch (MsalUiRequiredException exception) when (isSilentRequest)
            {
                // The filter means a non-silent request lets the MSAL exception propagate
                // unchanged. Here the MSAL exception is kept as the inner exception.
                throw new SharePointOnlineAuthenticationCanceledException("Interactive sign-in is required to acquire a SharePoint Online access token, but the request is silent.", exception);
            }

            // Set the access token in a SharePoint-specific header.
            context.Request.SetHeader(SharePointOnlineConfig.SharePointOnlineTokenHeaderName, token);

            // The header is already set when next runs, so every later step sees the token.
            return await next(context, cancellationToken);
        }
    }
}
