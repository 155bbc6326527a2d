/*
 * Keeps the latest active symbols and hands them to a RefreshStrategy. It refreshes automatically
 * when the observable reports new symbols, and on demand otherwise.
 */
using System;
using BelreVo.Platform.Browser.JavascriptRegistration;

namespace BelreVo.Platform.Browser
{
    public class ReportRefresher : RefreshActions, ActiveSymbolsObserver
    {
        private readonly RefreshStrategy strategy;
        /// <summary>
        /// Starts from the default symbols, so a refresh before the first change still has a value
        /// to pass.
        /// </summary>
        private ActiveSymbols symbols = ActiveSymbolsFactory.CreateDefault();

        public ReportRefresher(RefreshStrategy strategy, ActiveSymbolsObservable activeSymbolsObservable)
        {
            if (strategy == null)
            {
                throw new ArgumentNullException();
            }
            this.strategy = strategy;

            // Subscribing last means the strategy field is set before any notification can arrive.
            activeSymbolsObservable.AddSymbolObserver(this);
        }

        public void OnSymbolsChanged(ActiveSymbols activeSymbols)
        {
            symbols = activeSymbols;
            Refresh();
        }

        public void Refresh()
        {
            strategy.Refresh(symbols);
        }

        public void RefreshFromUserInteraction()
        {
            strategy.RefreshFromUserInteraction(symbols);
        }
    }
}
