/*
 * Resolves input strings (plain identifiers, SCREEN: screens or PORT: portfolios) into Ticker
 * objects through the interop resolver and keeps two views of them: WidgetTickers, with one ticker
 * per input, and InstructionTickers, where every composite is replaced by its leaf tickers. Three
 * cache maps persist across calls, so SetTickers resolves only inputs not seen before; SetExchange
 * and ClearAll empty them. Screens take a second step: ResolveScreens runs a query and an app to
 * list a screen's members, then passes them back to GetTickerList, which can recurse again.
 */
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;

namespace ScriptBuilder
{
    class IdentifierStore
    {
        BelreVo.Interop.LorraNexAPI.LorraNexAPI _widgetAPI;
        List<Ticker> _widgetTickers;
        List<Ticker> _instructionTickers;
        /// <summary>
        /// Keyed by resolved symbol, not by input string; an input that resolved to a different
        /// symbol is reached through _unmatchedInputSymbols.
        /// </summary>
        Dictionary<string, Ticker> _simpleTickerMap;
        Dictionary<string, List<Ticker>> _flattenedCompositesMap;
        /// <summary>
        /// Input string to resolved symbol, kept only when the two differ; FillMaps also counts a
        /// key here as already fetched.
        /// </summary>
        Dictionary<string, string> _unmatchedInputSymbols;
        ScriptBuilderApiCaller _api;        

        public IdentifierStore()
        {
            _widgetAPI = new BelreVo.Interop.LorraNexAPI.LorraNexAPIClass();
            _widgetAPI.SetArgs(new string[] { "OPEN_PORTFOLIO=TRUE" });
            _api = new ScriptBuilderApiCaller();
            _simpleTickerMap = new Dictionary<string, Ticker>();      
            _flattenedCompositesMap = new Dictionary<string, List<Ticker>>();
            _unmatchedInputSymbols = new Dictionary<string, string>();       
            _widgetTickers = new List<Ticker>();
            _instructionTickers = new List<Ticker>();
        }
      
        public List<Ticker> WidgetTickers => _widgetTickers;
        public List<Ticker> InstructionTickers => _instructionTickers;
        public SortType SortType { get; private set; } 

        /// <summary>
        /// FillMaps must run before ResetTickerLists, which indexes the maps directly and throws
        /// KeyNotFoundException for any uncached input. A null newSort reuses the last sort, and
        /// the two lists are sorted independently.
        /// </summary>
        public void SetTickers(List<string> inputStrings, SortType? newSort = null)
        {                      
            if (newSort.HasValue && newSort.Value != SortType) // Cached sort is not currently applicable
            {
                SortType = newSort.Value;
            }
            FillMaps(inputStrings);
            ResetTickerLists(inputStrings);
            SortHelper(_widgetTickers, SortType);
            SortHelper(_instructionTickers, SortType);            
        }

        /// <summary>
        /// Resolution depends on the local exchange, so the caches are emptied; the current lists
        /// stay until the next SetTickers.
        /// </summary>
        public void SetExchange(string exchange)
        {
            _widgetAPI.SetLocalExchange(exchange);
            _simpleTickerMap.Clear();
            _flattenedCompositesMap.Clear();
            _unmatchedInputSymbols.Clear();
        }

        public void ClearAll()
        {
            _simpleTickerMap.Clear();
            _flattenedCompositesMap.Clear();
            _unmatchedInputSymbols.Clear();
            _widgetTickers.Clear();
            _instructionTickers.Clear();
        }

        /// <summary>
        /// Ordering by Symbol gives BinarySearch a sorted list for the symbol-only probe. A match
        /// overwrites the ticker's Guid, and since InstructionTickers holds the cached instances,
        /// the caches keep that Guid too; unmatched symbols keep their constructor Guid.
        /// </summary>
        public List<Ticker> LoadTickersFromFile(List<string> tickers, List<TickerGuidPair> tickerGuids)
        {
            this.SetTickers(tickers);
            tickerGuids = tickerGuids.OrderBy(tg => tg.Symbol).ToList();
            foreach (Ticker t in InstructionTickers)
            {
                int index = tickerGuids.BinarySearch(new TickerGuidPair { Symbol = t.Symbol });
                if (index >= 0)
                {
                    t.Guid = Guid.Parse(tickerGuids[index].Guid);
                }
            }
            return InstructionTickers;
        }

        public List<Ticker> LoadTickersAppendMerge(List<Ticker> tickers, List<TickerGuidPair> tickerGuids)
        {
            // Old symbols come from InstructionTickers, so a composite loaded earlier re-enters as
            // its leaf symbols. ToList runs before SetTickers clears that list; old [A, B] plus
            // new [B, C, C] gives [A, B, C].
            IEnumerable<string> oldSymbolOrder = InstructionTickers.Select(x => x.Symbol);
            IEnumerable<string> newUniqueTickerSymbols = tickers.Select(x => x.Symbol).Except(oldSymbolOrder); // Resolve to avoid duplicates            
            return LoadTickersFromFile(oldSymbolOrder.Concat(newUniqueTickerSymbols).ToList(), tickerGuids);
        }

        /// <summary>
        /// Leaves are found by the composite's symbol, so removing a composite after the caches
        /// were emptied throws KeyNotFoundException.
        /// </summary>
        public void RemoveTicker(Ticker widgetTicker)
        {
            _widgetTickers.Remove(widgetTicker);
            if (widgetTicker.Type == Ticker.TickerType.IDENTIFIER)
            {
                _instructionTickers.Remove(widgetTicker);
            }
            else
            {
                List<Ticker> flattenedComposite = _flattenedCompositesMap[widgetTicker.Symbol];
                // Removes one copy per leaf of this composite, so copies that another input also
                // supplied remain, since Ticker equality is by value.
                flattenedComposite.ForEach(leaf => _instructionTickers.Remove(leaf));
            }
        }

        /// <summary>
        /// List.Sort is not stable, and an unmatched SortType leaves the order unchanged.
        /// </summary>
        private static void SortHelper(List<Ticker> toSort, SortType sortType)
        {
            if (sortType == SortType.ID_ASC)
            {
                toSort.Sort(delegate (Ticker a, Ticker b) { return a.Symbol.CompareTo(b.Symbol); });
            }
            else if (sortType == SortType.ID_DESC)
            {
                toSort.Sort(delegate (Ticker a, Ticker b) { return b.Symbol.CompareTo(a.Symbol); });
            }
            else if (sortType == SortType.NAME_ASC)
            {
                toSort.Sort(delegate (Ticker a, Ticker b) { return a.Name.CompareTo(b.Name); });
            }
            else if (sortType == SortType.NAME_DESC)
            {
                toSort.Sort(delegate (Ticker a, Ticker b) { return b.Name.CompareTo(a.Name); });
            }
        }

        /// <summary>
        /// Uses only the caches: an input "abc" that resolved to "ABC X" is found through its
        /// unmatched entry. Repeated inputs give repeated entries, and both lists share the same
        /// instances.
        /// </summary>
        private void ResetTickerLists(List<string> newTickers)
        {
            _widgetTickers.Clear(); _instructionTickers.Clear();
            foreach (string newTicker in newTickers)
            {
                string name = newTicker;
                if (_unmatchedInputSymbols.ContainsKey(newTicker)) 
                {
                    name = _unmatchedInputSymbols[newTicker];
                }

                _widgetTickers.Add(_simpleTickerMap[name]);
                if (_flattenedCompositesMap.ContainsKey(name))
                {
                    _instructionTickers.AddRange(_flattenedCompositesMap[name]);
                }
                else
                {
                    _instructionTickers.Add(_simpleTickerMap[name]);
                }
            }
        }

        private void FillMaps(List<string> inputStrings)
        {
            // Results are paired with toFetch by position, so an input and the symbol it resolved
            // to line up by index.
            List<string> toFetch = inputStrings.Where(s => !_simpleTickerMap.ContainsKey(s) && !_unmatchedInputSymbols.ContainsKey(s)).ToList();
            List<Ticker> result = GetTickerList(toFetch);
            for (int i = 0; i < result.Count; i++)
            {
                Ticker ticker = result[i];
                if (toFetch[i] != ticker.Symbol)
                {
                    _unmatchedInputSymbols[toFetch[i]] = ticker.Symbol;
                }
                _simpleTickerMap[ticker.Symbol] = ticker;
                if (ticker.Type != Ticker.TickerType.IDENTIFIER)
                {
                    _flattenedCompositesMap[ticker.Symbol] = recursiveUnpack(ticker); 
                }
            }
        }

        /// <summary>
        /// Leaves are identifiers and member-less composites; a screen holding a portfolio of A and
        /// B, then C, unpacks to [A, B, C].
        /// </summary>
        private static List<Ticker> recursiveUnpack(Ticker inputTicker)
        {
            if (inputTicker.Type == Ticker.TickerType.IDENTIFIER || inputTicker.Tickers.Count == 0)
            {
                return new List<Ticker> { inputTicker };
            }
            return inputTicker.Tickers.SelectMany(recursiveUnpack).ToList();
        }

        private const int MAX_RECURSION_DEPTH = 50;
        /// <summary>
        /// Every identifier goes through one Resolve call, and its JSON array yields one ticker per
        /// entry. Each invalid SCREEN: entry takes the next screenResult item, so screens match by
        /// order of appearance.
        /// </summary>
        public List<Ticker> GetTickerList(List<string> identifiers, int recursion_depth = 0)
        {


            List<Ticker> resultList = new List<Ticker>();
            List<Ticker> screenResult = new List<Ticker>();

            object identifiersArray = identifiers.ToArray();
            object resultObject;
            _widgetAPI.Resolve(identifiersArray, out resultObject);
            JArray result = JArray.Parse(resultObject as string);

            List<String> screens = identifiers.Where(s => s.StartsWith("SCREEN:")).ToList();
            
            if (screens.Any())
            {
                // Resolve the screens into FQL
                ResolveScreens(screens, out screenResult);
            }

            foreach(JToken input in result)
            {
                // Basic Ticker Info
                JToken basicInfo = input["basicIdInfo"];
                string resultSymbol = basicInfo["output"].ToString().Trim('"');
                string resultName = basicInfo["name"].ToString().Trim('"');               
                Ticker resultTicker = new Ticker(resultSymbol, resultName);

                //Underlying Tickers if this is a composite
                if (input["hasPortInfo"].ToString() == "true" && input["portInfo"]["bFetchedIdents"].ToString() == "true")
                {
                    JArray underlyingTickers = JArray.Parse(input["portInfo"]["idents"].ToString());  // Stores the underlying Tickers
                    for (int i = 0; i < underlyingTickers.Count(); i++)
                    {
                        JToken obj = underlyingTickers[i];
                        string underlyingSymbol = obj["output"].ToString().Trim('"');
                        string underlyingName = obj["name"].ToString().Trim('"');

                        resultTicker.Tickers.Add(new Ticker(underlyingSymbol, underlyingName));
                    }
                }

                // A failed screen is named DUMMY and skipped, so the result can be shorter than
                // the input.
                if (basicInfo["isValid"].ToString() == "false" && basicInfo["output"].ToString().Replace("\"", "").StartsWith("SCREEN:")) //was not a valid ticker but was a screen
                {                 
                    resultTicker = screenResult[0];
                    screenResult.RemoveAt(0);
                    if (resultTicker.Name == "DUMMY")
                    {                        
                        continue;
                    }
                }
                resultList.Add(resultTicker);
            }
            return resultList;
        }


        /// <summary>
        /// Several screens share one query sent against the first: for SCREEN:A and SCREEN:B,
        /// Aggregate yields GET_FQL_ARRAY(TICKER_LIST("SCREEN:A SCREEN:B),"CE_NAME()"); a single
        /// screen's result is wrapped in a one-element array, so symbols is indexed like screens
        /// either way.
        /// </summary>
        public void ResolveScreens(List<string> screens, out List<Ticker> tickersOut)
        {
            tickersOut = new List<Ticker>();
            Object[] stat = null;
            object[] symbols = null;
            if (screens.Count() > 1) // have more than one screen - get all the underlying tickers and their names
            {
                // Build the FQL String
                string FQL_output = screens.Aggregate("GET_FQL_ARRAY(TICKER_LIST(\"", (current, toAdd) => $"{current}{toAdd} ", output => $"{output.Trim()}),\"CE_NAME()\");");

                symbols = (Object[])_api.FetchData(screens[0], FQL_output, ref stat);
            }
            else if (screens.Count() == 1) // only one screen at a time - will need to resolve whole screen to get underlying tickers
            {
                symbols = new[] { _api.FetchData(screens[0], "CE_NAME();", ref stat) };
            }
            else //something went wrong before entering this function
            {
                symbols = null;
            }
           

            // Pairs each screen with the symbol at the same position, so each screen yields one
            // ticker.
            foreach (Ticker t in screens.Select((screen, i) => new Ticker(screen, (string)symbols[i])))
            {
                // run the app to resolve the screens to bloomberg formatted identifiers
                object[] appargs = { "ACTION=CALCULATE_SCREEN", "SCREEN_NAME=" + t.Name };
                // The Ticker constructor replaces a SCREEN: symbol's name with the text after the
                // prefix, so SCREEN_NAME gets the screen name, not the fetched symbol. Each ",
                // "-separated part of the reply is resolved through GetTickerList.
                string[] bloombergTickers = ((string)_api.RunApp("SCRIPT_BUILDER_DEUX", ref appargs)).Split(new[] { ", " }, StringSplitOptions.None);   //Get the resolved tickers from the app
                if (bloombergTickers.Any())  // there are underlying tickers and they need to be resolved now
                {
                    List<string> tickersFound = bloombergTickers.ToList();
                    List<Ticker> identifiers = GetTickerList(tickersFound);
                    foreach (Ticker ticker in identifiers)
                        t.Tickers.Add(ticker);
                }
                else // something went wrong - skip this screen
                {
                    // The ticker is still added, keeping tickersOut in step with the screens, and
                    // GetTickerList drops it by this name.
                    t.Name = "DUMMY";
                }
                tickersOut.Add(t);
            }
        }
    }
}
