using System;
using System.Collections.Generic;
using System.Linq;
using BelreVo.Utilities.Atlas;

namespace BelreVo.OiRemote.Common
{
    /// <summary>
    /// Provide Oi Remote utiltiy functions.
    /// </summary>
    public class Utilities
    {
        /// <summary>
        /// Take a simple csv string and split into seperate apps
        /// </summary>
        /// <param name="appsCsv">comma seperated list of apps to split</param>
        internal static IEnumerable<string> SplitEnabledAppsRegKeyList(string appsCsv)
        {
            // A null csv makes Split throw; the catch turns that into an empty list, so callers
            // never see null.
            try
            {
                return appsCsv.Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries).Select(a => a.Trim());
            }
            catch
            {
                return Enumerable.Empty<string>();
            }
        }
        
        /// <summary>
        /// Appends a url to a hostname
        /// </summary>
        /// <param name="serviceHostname">The service hostname</param>
        /// <param name="servicePath">The url path. Can be null.</param>
        /// <returns>a service url with hostname and optionally service path</returns>
        public static string BuildServiceUrl(string serviceHostname, object servicePath = null)
        {
            var path = (servicePath as string ?? string.Empty).TrimStart('/');
            if (!string.IsNullOrEmpty(path))
                return $"{serviceHostname.TrimEnd('/')}/{path}";

            return serviceHostname;
        }

        public static bool IsAppEnabledForWebView2(string appName)
        {

            try
            {
                // The registry value is a comma list such as "Excel, PowerPoint"; entries are
                // trimmed and compared case-insensitively.
                var appsCsv = RegistryHelper.GetRegistryStringSetting("OiRemote\\Settings", "WebView2Apps", "");
                var enabledApps = SplitEnabledAppsRegKeyList(appsCsv);
                return enabledApps.Contains(appName, StringComparer.OrdinalIgnoreCase);
            }
            catch
            {
                // Any registry failure counts as disabled.
                return false;
            }
        }
    }
}
