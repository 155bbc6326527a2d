/*
 * Holds the current active-symbol set and pushes each new set to the registered observers.
 * SetSymbols builds the set from the symbol list, its source, the locale read at call time and the
 * multiple-id flag, and then raises the event.
 */
using BelreVo.Platform.Browser.JavascriptRegistration;
using System;
using System.Collections.Generic;
using System.Linq;

namespace BelreVo.Platform.Browser
{
    public class ActiveSymbolsUpdater : ActiveSymbolsObservable
    {
        /// <summary>
        /// Starts with an empty handler so the event can be raised without a null check when no
        /// observer has been added.
        /// </summary>
        private event Action<ActiveSymbols> ActiveSymbolsUpdated = (ActiveSymbols e) => { };

        private ActiveSymbols currentActiveSymbols = ActiveSymbolsFactory.CreateDefault();
        private readonly LocaleDelegate localeDelegate;
        private readonly bool supportMultipleIds;

        public ActiveSymbolsUpdater(LocaleDelegate localeDelegate, bool supportMultipleIds)
        {
            this.localeDelegate = localeDelegate;
            this.supportMultipleIds = supportMultipleIds;
        }

        public void AddSymbolObserver(ActiveSymbolsObserver observer)
        {
            ActiveSymbolsUpdated += observer.OnSymbolsChanged;
        }

        public void SetSymbols(IList<string> symbols, SymbolSource source)
        {
            currentActiveSymbols = ActiveSymbolsFactory.Create(symbols.ToList(), source, localeDelegate.GetLocale(), supportMultipleIds);

            ActiveSymbolsUpdated(currentActiveSymbols);
        }
    }
}
