using System;
using System.Collections.Generic;
using System.Text.RegularExpressions;
using System.Windows.Threading;

using BelreVo.TaskPane.FuelService;
using BelreVo.TaskPane.FuelService.Services;
using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Panes.OutlookMain.Interfaces;
using BelreVo.TaskPane.Panes.OutlookMain.Models;

namespace BelreVo.TaskPane.Panes.OutlookMain.Utilities
{
    /// <summary>
    /// Runs the named-entity and ticker stages over one document's text and posts every result to
    /// the report dispatcher. A cancel request raised through the owner unwinds the current stage
    /// from any depth by throwing OperationCanceledException.
    /// </summary>
    class ParseProcess : IParseProcess
    {
        // Reference to owning class to check for cancellation request
        readonly ParseProcessThread _owner;

        // The dispatcher to use to report results into
        readonly Dispatcher _reportDispatcher;

        // Document being processed
        readonly string _docID;

        // The text to parse
        readonly string _text;

        public event EventHandler<ParseProcessReportArgs> ReportHandler;

        public event EventHandler<ParseProcessStageCompleteArgs> StageCompleteHandler;

        public event EventHandler<ParseProcessTerminatedArgs> TerminationHandler;

        public string DocID
        {
            get { return _docID; }
        }

        /// <summary>
        /// Ensures that processing should continue. If not, throws an exception to
        /// halt the parse process.
        /// </summary>
        private void EnsureNotCancelled()
        {
            // Throwing, rather than returning a flag, lets every check point stop the whole Parse
            // call without each caller testing a result.
            if (_owner.Cancelled)
                throw new OperationCanceledException();
        }

        public ParseProcess(ParseProcessThread owner, Dispatcher reportDispatcher, string docID, string text)
        {
            _owner = owner;
            _reportDispatcher = reportDispatcher;
            _docID = docID;
            _text = text;
        }

        /// <summary>
        /// Fires off a message on the report dispatcher that something has been resolved.
        /// </summary>
        /// <param name="textRange">Text range of what was detected</param>
        /// <param name="possibleMatches">Items matching the text range</param>
        private void ReportNewParseResult(TextRange textRange, ISet<Entity> possibleMatches)
        {
            // With no subscriber this returns before the cancellation check, so an unobserved
            // report never stops the parse.
            if (ReportHandler == null)
                return;
            EnsureNotCancelled();
            Action<string, TextRange, ISet<Entity> > reportProcessingResults = (id, t, e) => ReportHandler?.Invoke(this, new ParseProcessReportArgs(id, t, e));
            // BeginInvoke only queues the call. Results reach the handler later on the dispatcher
            // thread, in the order they were queued.
            _reportDispatcher.BeginInvoke(reportProcessingResults, _docID, textRange, possibleMatches);
        }

        /// <summary>
        /// Fire off a message that a stage of processing was completed
        /// </summary>
        /// <param name="finalStage">True if the last stepe of processing is also done</param>
        private void ReportStageComplete(bool finalStage)
        {
            if (StageCompleteHandler == null)
                return;
            EnsureNotCancelled();
            Action<string, bool> fireEvent = (id, fs) => StageCompleteHandler(this, new ParseProcessStageCompleteArgs(id, fs));
            _reportDispatcher.BeginInvoke(fireEvent, _docID, finalStage);
        }

        /// <summary>
        /// Indicate that the process was stopped and why
        /// </summary>
        /// <param name="cancelled">Was it cancelled</param>
        /// <param name="exception">Null unless processing failed because of an exception</param>
        public void ReportTerminated(bool cancelled, Exception exception = null)
        {
            // There is no cancellation check here, so termination is still reported after a cancel
            // has been requested.
            if (TerminationHandler == null)
                return;

            Action<string, bool, Exception> fireEvent = (id, cancellationFlag, exceptionRaised) => TerminationHandler(this, new ParseProcessTerminatedArgs(id, cancellationFlag, exceptionRaised));
            _reportDispatcher.BeginInvoke(fireEvent, _docID, cancelled, exception);
        }

        /// <summary>
        /// Resolves a list of symbols.
        /// </summary>
        /// <param name="symbols">Symbols to resolve</param>
        /// <returns>Resolved entities keyed by symbol, or null if the service returned nothing</returns>
        private IDictionary<string, Entity> DoTickerRecognition(IEnumerable<string> symbols)
        {
            // Duplicate symbols collapse to one request entry. The same set is then used to reject
            // response entries that were never asked for.
            ISet<string> symbolsToResolve = new HashSet<string>(symbols);
            SecurityInfoServiceArgs args = new SecurityInfoServiceArgs(symbolsToResolve);
            EnsureNotCancelled();
            FuelService.Models.SecurityInfoResponse resp = ServiceManager.GetSecurityInfo(args);
            // A null response gives null, which the caller treats the same as no matches.
            if (resp == null)
                return null;

            EnsureNotCancelled();

            IDictionary<string, Entity> results = new Dictionary<string, Entity>();

            foreach (FuelService.Models.SecurityInfo sec in resp.Results)
            {
                if (!symbolsToResolve.Contains(sec.Symbol))
                {
                    TPLogger.Error("Received information for a symbol that wasn't sent: '" + sec.Symbol + "'");
                    continue;
                }
                if (String.IsNullOrEmpty(sec.UniqueID))
                {
                    TPLogger.Error("Server returned empty identifier for: '" + sec.Symbol + "'");
                    continue;
                }
                IDictionary<string, string> extraFields = new Dictionary<string, string>();
                extraFields.Add("Ticker", sec.Ticker);
                Entity e = new Entity(sec.UniqueID, sec.Name, Entity.EquityCategoryName, extraFields);
                // Keyed by the indexer, so if the response repeats a symbol, the last entry wins.
                results[sec.Symbol] = e;
                EnsureNotCancelled();
            }

            return results;
        }

        public void RunTickerRecognition(WordStream wordStream)
        {   
            IDictionary<string, IList<int>> tickerCandidatesAndLocations = new Dictionary<string, IList<int>>();            

            // Candidate positions below are indexes into this list, and results are mapped back
            // through the same list.
            IList<TextRange> entries = wordStream.EntriesWithOnlyWords;
            
            // Fetch language reference info
            INaturalLanguageReference langReference = NaturalLanguageReferenceFactory.FetchLanguageReference();
            // Without a language reference the ticker stage is skipped, but Parse still reports
            // the final stage as complete.
            if (langReference == null)
            {
                TPLogger.Error("No ticker regex available.");
                return;
            }

            EnsureNotCancelled();

            // Create a list of excluded words
            ISet<string> excludedWords = new HashSet<string>();
            // Exclusions apply only when both the word sets and the list of non-ticker set names
            // exist. Set names with no matching word set are ignored.
            if (langReference.WordSets != null && langReference.NonTickerWordSets != null)
                foreach (string set in langReference.NonTickerWordSets)
                    if (langReference.WordSets.ContainsKey(set))
                        foreach (string word in langReference.WordSets[set])
                            if (!excludedWords.Contains(word))
                                excludedWords.Add(word);

            EnsureNotCancelled();

            Regex tickerDetector = new Regex(langReference.TickerRegex);

            // Collect candidates
            for (int i = 0; i < entries.Count; i++)
            {
                string contents = entries[i].Contents;
                if (tickerDetector.IsMatch(contents))
                {
                    // Exclusion is an exact, case-sensitive match on the whole entry text.
                    if (!excludedWords.Contains(contents))
                    {
                        // Example: "IBM" at entries 3 and 10 gives {"IBM": [3, 10]}. That is one
                        // symbol sent to the service and two results reported.
                        if (tickerCandidatesAndLocations.ContainsKey(contents))
                            tickerCandidatesAndLocations[contents].Add(i);
                        else
                        {
                            IList<int> locations = new List<int>();
                            locations.Add(i);
                            tickerCandidatesAndLocations.Add(contents, locations);
                        }
                    }
                }
            }

            // Released before the service call, so it is not held during the network lookup.
            NaturalLanguageReferenceFactory.ReleaseLanguageReference(langReference);

            // There are no valid candidates so no further processing can be done
            if (tickerCandidatesAndLocations.Count <= 0)
                return;

            // Recognize!
            IDictionary<string, Entity> recognizerResults = DoTickerRecognition(tickerCandidatesAndLocations.Keys);
            if (recognizerResults == null || recognizerResults.Count <= 0)
                return;
            EnsureNotCancelled();
            foreach (string resultSymbol in recognizerResults.Keys)
            {
                if (!tickerCandidatesAndLocations.ContainsKey(resultSymbol))
                {
                    TPLogger.Error("Received information for a symbol that wasn't sent: '" + resultSymbol + "'");
                    continue;
                }
                Entity appPanelResult = recognizerResults[resultSymbol];
                // Map back to entries
                IList<int> matchingEntries = tickerCandidatesAndLocations[resultSymbol];
                foreach (int entry in matchingEntries)
                {
                    TextRange textRange = entries[entry];
                    // One report per occurrence, each carrying a single-entity set.
                    ReportNewParseResult(textRange, new HashSet<Entity>() { appPanelResult });
                }
            }
        }

        /// <summary>
        /// Report results of the named entity recognition that match text ranges
        /// that were previously identified as nouns
        /// </summary>
        /// <param name="nouns">Nouns found in the input text</param>
        /// <param name="resultsBySymbol">Recognizer results keyed by symbol</param>
        /// <param name="extraFieldNames">Names of the extra fields for each result type</param>
        private void ProcessNameEntityResults(IEnumerable<TextRange> nouns, IDictionary<string, FuelService.Models.NamedEntityResult> resultsBySymbol, IDictionary<string, IList<string>> extraFieldNames)
        {
            foreach (TextRange noun in nouns)
            {
                if (resultsBySymbol.ContainsKey(noun.Contents))
                {
                    // Matches that EntityIdentityComparer treats as the same entity are kept once.
                    ISet<Entity> possibleMatches = new SortedSet<Entity>(new EntityIdentityComparer());
                    foreach (var match in resultsBySymbol[noun.Contents].Matches)
                    {
                        IDictionary<string, string> extraFields = null;
                        if (extraFieldNames.ContainsKey(match.Type))
                        {
                            extraFields = new Dictionary<string, string>();
                            IList<string> efn = extraFieldNames[match.Type];
                            // Field names and values are paired by position, and pairing stops at
                            // the shorter list. A type missing from the return types gets null
                            // extra fields.
                            for (int i = 0; i < efn.Count && i < match.ExtraFields.Count; i++)
                            {
                                extraFields.Add(efn[i], match.ExtraFields[i]);
                            }
                        }
                        Entity e = new Entity(match.UniqueID, match.Name, match.Type, extraFields);
                        if (!possibleMatches.Contains(e))
                            possibleMatches.Add(e);
                    }
                    // Nouns whose result has no matches are not reported.
                    if (possibleMatches.Count > 0)
                        ReportNewParseResult(noun, possibleMatches);
                }
            }
        }

        public void RunNameEntityRecognition(WordStream wordStream)
        {
            IList<TextRange> nouns = NounIdentifierFactory.GetNounIdentifierService().Process(wordStream);

            if (nouns == null || nouns.Count == 0)
                return;

            EnsureNotCancelled();

            // Each distinct noun text is requested once, but results are reported at every
            // occurrence of that text.
            ISet<string> textsOfNouns = new HashSet<string>();
            foreach (TextRange nounTextRange in nouns)
                if (!textsOfNouns.Contains(nounTextRange.Contents))
                    textsOfNouns.Add(nounTextRange.Contents);

            EnsureNotCancelled();

            // Track processed symbols
            ISet<string> symbolsAlreadyProcessed = new HashSet<string>();
            // Set of symbols to process next
            ISet<string> symbolsForNextProcessingRequest = new HashSet<string>(textsOfNouns);

            // Nouns are sent in batches. The number of results in one response sets the size of
            // the next batch. Example: 250 distinct nouns with a first answer of 100 results means
            // the next request carries up to 100 unsent nouns. The loop ends when every noun has
            // been answered or a response comes back empty.
            while (true)
            {
                // Query server
                FuelService.Models.NamedEntityResponse resp = FuelService.ServiceManager.NamedEntityRecognition(new NamedEntityRecognitionServiceArgs(symbolsForNextProcessingRequest, null));
                if (resp == null || resp.Results == null || resp.Results.Count < 1)
                    // If nothing comes back from the recognizer, there's nothing to process
                    break;
                EnsureNotCancelled();
                int numRequested = resp.Results.Count;
                IDictionary<string, FuelService.Models.NamedEntityResult> symbolToResult = new Dictionary<string, FuelService.Models.NamedEntityResult>();
                foreach (FuelService.Models.NamedEntityResult result in resp.Results)
                {
                    if (symbolsAlreadyProcessed.Contains(result.Symbol))
                    {
                        // If this happens, it means the server found this symbol that we told it we've processed already
                        TPLogger.Error("Server returned a symbol that has already been marked as processed: " + result.Symbol);
                        // A symbol answered twice ends this stage with no further reports. The
                        // ticker stage still runs afterwards.
                        return;
                    }
                    else
                        symbolsAlreadyProcessed.Add(result.Symbol);
                    // If something unknown comes back from the server, no action will be taken since
                    // the results aren't tagged accordingly 
                    if (result.Matches != null && result.Matches.Count >= 1)
                        symbolToResult.Add(result.Symbol, result);
                }
                IDictionary<string, IList<string>> extraFieldNames = new Dictionary<string, IList<string>>();
                // Add throws if two return types share a name.
                foreach (var rt in resp.ReturnTypes)
                    extraFieldNames.Add(rt.Name, rt.ExtraFieldNames);
                // All nouns are passed each time. Only nouns answered in this batch find a result.
                ProcessNameEntityResults(nouns, symbolToResult, extraFieldNames);
                if (symbolsAlreadyProcessed.Count >= textsOfNouns.Count)
                    break;
                EnsureNotCancelled();
                symbolsForNextProcessingRequest.Clear();
                foreach (string symbol in textsOfNouns)
                    if (!symbolsAlreadyProcessed.Contains(symbol))
                    {
                        symbolsForNextProcessingRequest.Add(symbol);
                        if (symbolsForNextProcessingRequest.Count >= numRequested)
                            break;
                    }
            }
        }

        public void Parse()
        {
            // Named entities are reported first, then stage complete (false), then tickers, then
            // stage complete (true).
            WordStream wordStream = WordSplitter.Process(_text);
            EnsureNotCancelled();
            RunNameEntityRecognition(wordStream);
            ReportStageComplete(false);
            RunTickerRecognition(wordStream);
            ReportStageComplete(true);
        }
    }
}
