/*
 * Fallback refresh strategy: symbol changes do nothing, and only a user-initiated refresh reloads
 * the browser page.
 */
using BelreVo.Platform.Browser.JavascriptRegistration;

namespace BelreVo.Platform.Browser
{
    public class DefaultRefreshStrategy : RefreshStrategy
    {
        private readonly AxBrowserMpFunctions AxBrowserMp;

        public DefaultRefreshStrategy(AxBrowserMpFunctions AxBrowserMp)
        {
            this.AxBrowserMp = AxBrowserMp;
        }

        /// <summary>
        /// Symbol changes leave the page as it is; nothing is reloaded.
        /// </summary>
        public void Refresh(ActiveSymbols symbols)
        {
            
        }

        public void RefreshFromUserInteraction(ActiveSymbols symbols)
        {
            AxBrowserMp.Reload();
        }
    }
}
