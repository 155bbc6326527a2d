/*
 * Holds fixed settings for the Pitchly feature: a service name and a path, a map of options for
 * the embedded browser control, and the names of JavaScript promise methods and an event grouped
 * under one namespace.
 */
using System.Collections.Generic;
using DMInterfaces.Pitchbook;

namespace BrataRex.Pitchly
{
    public static class PitchlyConfiguration
    {
        public const string WealthReportsServiceName = "wealth-reports-my";
        public const string PitchlyPath = "pitchly";

        /// <summary>
        /// A single dictionary instance, built once when the class is first used; entries added or
        /// changed through it are seen by every later reader.
        /// </summary>
        public static IDictionary<string, object> PitchlyBrowserControlConfiguration { get; } =
            new Dictionary<string, object>
            {
                ["HIDE_STATUS_BAR"] = true,
                ["TOOLBAR"] = string.Empty,
                ["APP_LOG_STAMP"] = "PitchlySidebar",
                ["USE_BROWSER_TITLE"] = true,
                ["AUTHENTICATION_METHOD"] = "otp",
                ["SHARE_COMPONENT_ARGS_WITH_POPUPS"] = true,
                ["MULTI_PROCESS_MODE"] = true
            };

        /// <summary>
        /// Method and event names that are meant to be used together with the Namespace value
        /// below.
        /// </summary>
        public static class JsPromiseRegistry
        {
            public const string Namespace = "fdsPitchly";
            public const string ExportMethodName = "export";
            public const string ExportScreenVisibleMethodName = "exportScreenVisible";
            public const string GetSlideSizeMethodName = "getSlideSize";
            public const string OnSlideSizeUpdatedEventName = "onSlideSizeUpdated";
        }
    }
}
