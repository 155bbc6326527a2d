/*
 * Symbol source that accepts symbols and observers but discards both, so no observer is ever
 * notified.
 */
using BelreVo.Platform.Browser.JavascriptRegistration;
using System.Collections.Generic;

namespace BelreVo.Platform.Browser
{
    public class NullSymbolsObservable : ActiveSymbolsObservable
    {
        public void SetSymbols(IList<string> symbols, SymbolSource source)
        {
        }

        public void AddSymbolObserver(ActiveSymbolsObserver observer)
        {
        }
    }
}
