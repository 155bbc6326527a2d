/*
 * Contract for a component that accepts a symbol list tagged with its source and lets observers
 * register for changes.
 */
using System.Collections.Generic;

namespace BelreVo.Platform.Browser
{
    using JavascriptRegistration;

    public interface ActiveSymbolsObservable
    {
        void SetSymbols(IList<string> symbols, SymbolSource source);
        void AddSymbolObserver(ActiveSymbolsObserver observer);
    }
}
