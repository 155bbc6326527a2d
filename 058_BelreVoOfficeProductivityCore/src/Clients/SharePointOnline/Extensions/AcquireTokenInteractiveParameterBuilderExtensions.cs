/*
 * Sets an MSAL interactive token request to use either the embedded web view or the system
 * browser, following the same AuthSettings check that picks the redirect URI.
 */
using BelreVo.Office.Productivity.Core.Clients.SharePointOnline.Settings;
using Microsoft.Identity.Client;

namespace BelreVo.Office.Productivity.Core.Clients.SharePointOnline.Extensions
{
    internal static class AcquireTokenInteractiveParameterBuilderExtensions
    {
        public static AcquireTokenInteractiveParameterBuilder WithConfiguredInteractiveAuth(this AcquireTokenInteractiveParameterBuilder parameterBuilder)
        {
            var useEmbeddedBrowser = AuthSettings.UseEmbeddedBrowserForMsalAuth();
            return parameterBuilder.WithUseEmbeddedWebView(useEmbeddedBrowser);
        }
    }
}
