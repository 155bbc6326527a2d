/*
 * Builds the default app-state settings for a browser dialog, keyed by upper-case setting names.
 * Each call returns a new dictionary, so a caller can change its copy without affecting any other
 * caller's.
 */
namespace BelreVo.Platform.Dialogs.BrowserSettingsUtilities
{
    using System.Collections.Generic;

    public class DefaultAppStateFactory
    {
        public static IDictionary<string, object> Create()
        {
            var appState = new Dictionary<string, object>()
            {
                { "HIDE_STATUS_BAR", true },
                { "USE_BROWSER_TITLE", true },
                { "AUTHENTICATION_METHOD", "otp" },
                { "SHARE_COMPONENT_ARGS_WITH_POPUPS", true },
                { "MULTI_PROCESS_MODE", true },
            };

            return appState;
        }
    }
}
