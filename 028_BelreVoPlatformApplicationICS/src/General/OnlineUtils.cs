using System;
using System.Diagnostics;

namespace BelreVo.Platform.Application.ICS.General
{
    /// <summary>
    /// Static class that contains anything useful for online assistant
    /// </summary>
    public static class OnlineUtils
    {
        /// <summary>
        /// Launches the online assistant at a specified spot.
        /// Uses the delivered URL prefix.
        /// </summary>
        /// <param name="module">Given module</param>
        /// <param name="topic">Given topic</param>
        public static void LaunchOnlineAssistant(String module, String topic)
        {
            // Arguments are joined into the URI as given, without escaping, so the caller must
            // pass values that are valid in a query string.
            System.Diagnostics.Process.Start("syvarel://belrevo/Online%20Assistant?_module=" + module + "&_topic=" + topic);
        }
    }
}
