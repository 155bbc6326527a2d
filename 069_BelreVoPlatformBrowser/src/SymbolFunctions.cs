/*
 * Bridges active symbols and portfolios between JavaScript and native code through five registered
 * functions. The symbol list JavaScript reads is a local copy. It starts from a default and is
 * replaced only when the observable calls OnSymbolsChanged, because setActiveSymbol sends its
 * input to the observable instead of writing the copy directly. Portfolio calls pass through
 * PortfolioConversions to the portfolio delegate. The constructor subscribes this instance, so the
 * observable holds a reference to it from construction on.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using BelreVo.Platform.Browser.JavascriptRegistration;
using BelreVo.Utilities.Atlas;

namespace BelreVo.Platform.Browser
{
    public class SymbolFunctions : FunctionNotary, ActiveSymbolsObserver
    {
        public static readonly string SetActiveSymbolsName = "setActiveSymbol";
        public static readonly string GetActiveSymbolsName = "getActiveSymbol";
        public static readonly string SetPortfoliosName = "setPortfolios";
        public static readonly string GetPortfoliosName = "getPortfolios";
        public static readonly string GetPortfolioBroadcastModes = "getBroadcastMode";

        /// <summary>
        /// This default holds until the first OnSymbolsChanged notification arrives.
        /// </summary>
        private ActiveSymbols activeSymbols = ActiveSymbolsFactory.CreateDefault();
        private readonly CurrentPortfolioDelegate currentPortfolioDelegate;
        private readonly ActiveSymbolsObservable activeSymbolsObservable;

        public SymbolFunctions(CurrentPortfolioDelegate currentPortfolioDelegate, ActiveSymbolsObservable activeSymbolsObservable)
        {
            this.currentPortfolioDelegate = currentPortfolioDelegate;
            this.activeSymbolsObservable = activeSymbolsObservable;
            // Subscribing happens after both fields are set, so a notification sent during
            // registration finds the object ready.
            this.activeSymbolsObservable.AddSymbolObserver(this);
        }
        
        public void RegisterPromiseFunctionsWithRegistry(PromiseFunctionRegistry registry)
        {
            registry.RegisterFunction(SetActiveSymbolsName, JSNamespace.PromisesController, 
                (SetActiveSymbols));
            registry.RegisterFunction(GetActiveSymbolsName, JSNamespace.PromisesController, 
                (GetActiveSymbols));
            registry.RegisterFunction(SetPortfoliosName, JSNamespace.PromisesPortfolio, 
                (SetPortfolios));
            registry.RegisterFunction(GetPortfoliosName, JSNamespace.PromisesPortfolio, 
                (GetPortfolios));
            registry.RegisterFunction(GetPortfolioBroadcastModes, JSNamespace.PromisesPortfolio, GetPortfolioBroadcastMode);
        }

        public void OnSymbolsChanged(ActiveSymbols activeSymbols)
        {
            this.activeSymbols = activeSymbols;
        }

        private void SetActiveSymbols(Array arguments)
        {
            var symbols = ParseArgumentsForSymbols(arguments);
            // The local copy is not touched here; it changes only if the observable notifies
            // observers, tagged as coming from JavaScript.
            this.activeSymbolsObservable.SetSymbols(symbols, SymbolSource.JAVASCRIPT);
        }

        private void GetActiveSymbols(Array arguments, ref object result)
        {
            result = this.activeSymbols.ToJavaScriptObject();
        }

        /// <summary>
        /// Accepts a single string or an array and keeps only its strings. For example, "IBM" gives
        /// ["IBM"], and ["IBM", 5, "MSFT"] gives ["IBM", "MSFT"]. Any other first argument,
        /// including null, gives an empty list. An empty arguments array makes GetValue(0) throw
        /// IndexOutOfRangeException.
        /// </summary>
        private List<string> ParseArgumentsForSymbols(Array arguments)
        {
            if (arguments.GetValue(0) is string)
            {
                return new List<string>
                {
                    arguments.GetValue(0) as string
                };
            }

            if (arguments.GetValue(0) is object[])
            {
                return (arguments.GetValue(0) as object[]).OfType<string>().ToList();
            }

            return new List<string>();
        }

        private void SetPortfolios(Array arguments)
        {
            try
            {
                // A conversion error is logged as a warning and the current portfolios stay as
                // they were. JavaScript gets no error, and other exceptions pass through.
                var portfolios = PortfolioConversions.ArrayToDictionary(arguments);
                this.currentPortfolioDelegate.SetPortfolios(portfolios, PortfolioSource.JAVASCRIPT);
            }
            catch (PortfolioConversions.PortfolioConversionError e)
            {
                Log.Warn(e.ToString());
            }
        }

        private void GetPortfolios(Array arguments, ref object result)
        {
            var portfolios = this.currentPortfolioDelegate.GetPortfolios();
            // This is the reverse conversion, from the delegate's dictionary to an array for
            // JavaScript.
            result = PortfolioConversions.DictionaryToArray(portfolios);
        }

        private void GetPortfolioBroadcastMode(Array arguments, ref object result)
        {
            result = this.currentPortfolioDelegate.GetPortfolioBroadcastMode();
        }
    }
}
