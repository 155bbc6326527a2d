/*
 * Exposes a BrowserConfiguration as RefreshStrategyOptions, which RefreshStrategyFactory and
 * URLRefreshStrategy read to choose and build a refresh.
 */
using BelreVo.Platform.Browser.Settings;

namespace BelreVo.Platform.Browser
{
    public class BrowserRefreshStrategyOptions : RefreshStrategyOptions
    {
        private BrowserConfiguration configuration;

        public BrowserRefreshStrategyOptions(BrowserConfiguration config)
        {
            configuration = config;
        }

        /// <summary>
        /// Each property reads the configuration on every call instead of copying it in the
        /// constructor, so later configuration changes are seen; BaseUrl maps to RefreshCmdPrefix
        /// and OptionalQueries to RefreshCmdSuffix.
        /// </summary>
        public string BaseUrl
        {
            get
            {
                return configuration.RefreshCmdPrefix;
            }
        }

        public string OptionalQueries
        {
            get
            {
                return configuration.RefreshCmdSuffix;
            }
        }

        public string CommandType
        {
            get
            {
                return configuration.RefreshCmdType;
            }
        }

        public string GetFullAppUrl()
        {
            return configuration.GetFullAppURL();
        }
    }
}
