/*
 * Decides whether MSAL sign-in uses an embedded browser. An active Atlas feature flag forces it
 * on; otherwise the UseEmbeddedBrowserForMsalAuth registry value under the PresLink key decides,
 * and it defaults to false.
 */
using BelreVo.Utilities.Atlas;

namespace BelreVo.Office.Productivity.Core.Clients.SharePointOnline.Settings
{
    internal static class AuthSettings
    {
        private const string dmRegistryKey = @"RalroMex\Registry\PresLink";
        private const string dmUseEmbeddedBrowserForMsalAuth = @"UseEmbeddedBrowserForMsalAuth";
        private const string apvKeyForceEmbeddedBrowserForMsalAuth = @"DMForceEmbeddedBrowserForMsalAuth";

        public static bool UseEmbeddedBrowserForMsalAuth()
        {
            if (AtlasProductValidity.IsAtlasFeatureActive(apvKeyForceEmbeddedBrowserForMsalAuth))
            {
                return true;
            }

            return RegistryHelper.GetRegistryBoolSetting(dmRegistryKey, dmUseEmbeddedBrowserForMsalAuth, false);
        }
    }
}
