/*
 * Refreshes by passing the new active symbols to the JavaScript event executor, and treats
 * user-triggered refreshes exactly like symbol changes.
 */
using BelreVo.Platform.Browser.JavascriptRegistration;

namespace BelreVo.Platform.Browser
{
    public class JSRefreshStrategy : RefreshStrategy
    {
        private readonly EventExecutor executor;

        public JSRefreshStrategy(EventExecutor executor)
        {
            this.executor = executor;
        }

        public void Refresh(ActiveSymbols symbols)
        {
            executor.OnSymbolsChanged(symbols);
        }

        /// <summary>
        /// There is no separate user-interaction behaviour; the executor receives the same call.
        /// </summary>
        public void RefreshFromUserInteraction(ActiveSymbols symbols)
        {
            Refresh(symbols);
        }
    }
}
