/*
 * Picks a refresh strategy based on the options' CommandType.
 */
using BelreVo.Platform.Browser.JavascriptRegistration;

namespace BelreVo.Platform.Browser
{
    public class RefreshStrategyFactory
    {
        public static RefreshStrategy Create(AxBrowserMpFunctions AxBrowserMp, EventExecutor executor, RefreshStrategyOptions options)
        {
            // The comparison is exact and case-sensitive. "URL" builds URL loading and "JS"
            // notifies script; anything else, including null or "url", falls back to a plain
            // reload.
            if (options.CommandType == "URL")
            {
                return new URLRefreshStrategy(AxBrowserMp, options);
            }
            else if (options.CommandType == "JS")
            {
                return new JSRefreshStrategy(executor);
            }
            else
            {
                return new DefaultRefreshStrategy(AxBrowserMp);
            }
        }
    }
}
