using System;
using System.Collections.Generic;
using BelreVo.Platform.Browser.JavascriptRegistration;
using BelreVo.Platform.Browser.Settings;

namespace BelreVo.Platform.Browser
{
    /// <summary>
    /// Joins the page's active symbols to the hosting application's: symbols the host sets go to
    /// the page as broadcast, and symbols the page sets go to the host; broadcast symbols are not
    /// sent back to the host.
    /// </summary>
    public class BroadcastSymbolsDelegateImpl : BroadcastSymbolsDelegate
    {
        private readonly BrowserApplicationInterface app;

        public BroadcastSymbolsDelegateImpl(BrowserApplicationInterface app)
        {
            this.app = app;
        }

        public event Action<IList<string>, SymbolSource> SymbolsBroadcast = delegate { };

        public void SetSymbols(IList<string> symbols)
        {
            SymbolsBroadcast(symbols, SymbolSource.BROADCAST);
        }

        public void OnSymbolsChanged(ActiveSymbols activeSymbols)
        {
            if (activeSymbols == null || activeSymbols.Source == SymbolSource.BROADCAST)
            {
                return;
            }
            app.ActiveSymbols = activeSymbols.Tickers;
        }
    }

    /// <summary>
    /// Without a hosting application, nothing is broadcast either way.
    /// </summary>
    public class NullBroadcastSymbolsDelegate : BroadcastSymbolsDelegate
    {
        public event Action<IList<string>, SymbolSource> SymbolsBroadcast = delegate { };

        public void SetSymbols(IList<string> symbols)
        {
        }

        public void OnSymbolsChanged(ActiveSymbols activeSymbols)
        {
        }
    }

    public static class BroadcastSymbolsDelegateFactory
    {
        public static BroadcastSymbolsDelegate Create(BrowserApplicationInterface app, BrowserConfiguration config)
        {
            if (app == null)
            {
                return new NullBroadcastSymbolsDelegate();
            }
            return new BroadcastSymbolsDelegateImpl(app);
        }
    }
}
