/*
 * BroadcastSymbols holds a settable set of active symbols. BroadcastSymbolsDelegate observes
 * ActiveSymbols changes, accepts raw symbol lists, and raises an event that carries a list and its
 * SymbolSource.
 */
using System;
using System.Collections.Generic;

namespace BelreVo.Platform.Browser
{
    using JavascriptRegistration;

    public interface BroadcastSymbols
    {
        IEnumerable<string> ActiveSymbols { get; set; }
    }

    public interface BroadcastSymbolsDelegate : ActiveSymbolsObserver
    {
        void SetSymbols(IList<string> symbols);
        event Action<IList<string>, SymbolSource> SymbolsBroadcast;
    }
}
