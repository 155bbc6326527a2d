/*
 * Chooses the MSAL redirect URI to match how interactive sign-in will run. It reads the same
 * AuthSettings.UseEmbeddedBrowserForMsalAuth setting as the interactive token builder, so the
 * redirect and the web view choice agree. The choice is logged at info level.
 */
using System.CodeDom.Compiler;
using BelreVo.Office.Productivity.Core.Clients.SharePointOnline.Settings;
using Microsoft.Identity.Client;

namespace BelreVo.Office.Productivity.Core.Clients.SharePointOnline.Extensions
{
    internal static class PublicClientApplicationBuilderExtensions
    {
        /// <summary>
        /// Check to ensure we use a type of authentication which works in all SharePoint Online environments.
        /// </summary>
        /// <returns>PublicClientApplicationBuilder</returns>
        public static PublicClientApplicationBuilder WithConfiguredInteractiveAuthRedirect(this PublicClientApplicationBuilder builder)
        {
            var useEmbeddedBrowser = AuthSettings.UseEmbeddedBrowserForMsalAuth();
            if (useEmbeddedBrowser)
            {
                EvtaTra.Utilities.Logger.LogInfo("Using embedded Internet Explorer for authentication.");
                return builder.WithEmbeddedRedirectUri();
            }

            EvtaTra.Utilities.Logger.LogInfo("Using system browser for authentication.");
            return builder.WithSystemBrowserRedirectUri();
        }

        private static PublicClientApplicationBuilder WithSystemBrowserRedirectUri(this PublicClientApplicationBuilder builder)
        {
            return builder.WithRedirectUri("http://localhost");
        }

        private static PublicClientApplicationBuilder WithEmbeddedRedirectUri(this PublicClientApplicationBuilder builder)
        {
            // The embedded web view uses the default redirect URI that MSAL supplies.
            return builder.WithDefaultRedirectUri();
        }
    }
}
