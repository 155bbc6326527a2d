/*
 * Sends every request to two fetchers and returns the FENDEMEX answer, recording disagreements
 * through ShadowLogger. Queue, batch, online and refresh calls go to both sides. Pending state,
 * queue state and progress events come from the FENDEMEX side alone. ShadowLogger counts matches
 * per refresh and logs each mismatch with both serialized results. It treats responses as equal
 * when they match exactly, differ within a relative tolerance, or pair an error with a null
 * result. BeginRefresh creates the logger, so with logging on it must run before FetchAsync and
 * FinishRefresh.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using Newtonsoft.Json;

namespace BelreVo.LEO.CoiHook.Fql
{
    /// <summary>
    /// Runs both the VMS and STREAM =FDS backends on requests, returns the results from the VMS backend, and
    /// logs any requests where the results are different.
    /// </summary> 
    class ShadowFql : IFdsFql
    {
        /// <summary>
        /// Both backends run on each request; only the FENDEMEX answer is returned, and the streaming
        /// answer is used only for comparison.
        /// </summary>
        private readonly StreamingPipeFqlFetcher _streamingPipeFql;
        private readonly FendemexFqlFetcher _fendemexFql;
        private readonly Func<string> _activeWorkbookName;
        /// <summary>
        /// Replaced on every BeginRefresh, so its counts cover a single refresh; it is null until
        /// the first BeginRefresh.
        /// </summary>
        private ShadowLogger _logger;
        private readonly bool _logData;

        public ShadowFql(FendemexHolder fendemex, Func<bool> isCanceled, Func<string> activeWorkbookName, bool logData = true)
        {
            _fendemexFql = new FendemexFqlFetcher(fendemex);
            _streamingPipeFql = new StreamingPipeFqlFetcher(isCanceled);
            _activeWorkbookName = activeWorkbookName;
            _logData = logData;
        }

        public IFqlResponse FetchSync(FdsFormula formula)
        {
            // The two sides are fetched one after the other, and the sync comparison is logged
            // even when _logData is false.
            var fendemexResponse = _fendemexFql.FetchSync(formula);
            var fonixResponse = _streamingPipeFql.FetchSync(formula);
            
            ShadowLogger.LogSyncResponse(formula, fendemexResponse, fonixResponse, _activeWorkbookName());
            return fendemexResponse;
        }

        public void QueueAsync(FdsFormula formula)
        {
            _fendemexFql.QueueAsync(formula);
            _streamingPipeFql.QueueAsync(formula);
        }

        public IFqlResponse FetchAsync(FdsFormula formula)
        {
            // Each formula is awaited on both sides before the FENDEMEX answer is returned, so the
            // slower side sets the pace.
            var fendemexResponse = _fendemexFql.FetchAsync(formula);
            var fonixResponse = _streamingPipeFql.FetchAsync(formula);

            if (_logData)
            {
                _logger.ProcessResponse(formula, fendemexResponse, fonixResponse);
            }

            return fendemexResponse;
        }

        public bool IsPending(FdsFormula formula)
        {
            // Pending, queued and progress state all follow the FENDEMEX side, because that side
            // supplies the returned results.
            return _fendemexFql.IsPending(formula);
        }
        
        public bool GetOnline()
        {
            // Both checks must pass; a FENDEMEX failure short-circuits and skips the streaming
            // check.
            return _fendemexFql.GetOnline() && _streamingPipeFql.GetOnline();
        }

        public bool FqlRequestsCanProceed()
        {
            return _fendemexFql.FqlRequestsCanProceed() && _streamingPipeFql.FqlRequestsCanProceed();
        }

        public bool HasQueuedRequests()
        {
            return _fendemexFql.HasQueuedRequests();
        }

        public IEnumerable<FdsFormula> MakeQueuedRequests()
        {
            // The streaming batch is sent before the FENDEMEX one; only the FENDEMEX formulas are returned
            // to drive FetchAsync.
            _streamingPipeFql.MakeQueuedRequests();
            return _fendemexFql.MakeQueuedRequests();
        }

        /// <summary>
        /// Subscribers attach to the FENDEMEX fetcher only, so streaming progress is never
        /// forwarded.
        /// </summary>
        public event EventHandler<ProgressUpdateEventArgs> ProgressUpdate
        {
            add { _fendemexFql.ProgressUpdate += value; }
            remove { _fendemexFql.ProgressUpdate -= value; }
        }

        public void BeginRefresh(string signal)
        {
            _fendemexFql.BeginRefresh(signal);
            _streamingPipeFql.BeginRefresh(signal);

            if (_logData)
            {
                // A fresh logger resets the match counts and captures the workbook name as of the
                // start of the refresh.
                _logger = new ShadowLogger(_activeWorkbookName());
            }
        }

        public void FinishRefresh(string signal)
        {
            _fendemexFql.FinishRefresh(signal);
            _streamingPipeFql.FinishRefresh(signal);

            if (_logData)
            {
                // Emits one summary per refresh with the counts gathered since BeginRefresh.
                _logger.LogRefresh();
            }
        }

        public void ClearRequests()
        {
            _fendemexFql.ClearRequests();
            _streamingPipeFql.ClearRequests();
        }
    }

    class ShadowLogger
    {
        private readonly string _workbookName;
        private int _numCodes;
        private int _numMatches;
        private bool _containsPsetcal;

        public ShadowLogger(string workbookName)
        {
            _workbookName = workbookName;
        }

        public void ProcessResponse(FdsFormula formula, IFqlResponse fendemexResponse, IFqlResponse pipeResponse)
        {
            // Every compared formula counts, matched or not, so NumMatches equals NumCodes only
            // when nothing differed.
            _numCodes++;
            if (Match(fendemexResponse, pipeResponse))
            {
                _numMatches++;
            }
            else
            {
                LogBadFetch(formula, fendemexResponse, pipeResponse, _workbookName);
            }

            // Request is upper-case, so lower-casing it makes the "psetcal" test case-insensitive;
            // once set, the flag stays set for the rest of the refresh.
            if (!_containsPsetcal && formula.Request.ToLowerInvariant().Contains("psetcal"))
            {
                _containsPsetcal = true;
            }
        }

        public void LogRefresh()
        {
            // Match is also true when no codes were compared, since 0 equals 0.
            Log(new Dictionary<string, string>
            {
                ["Action"] = "StreamingShadowModeRefresh",
                ["NumCodes"] = _numCodes.ToString(CultureInfo.InvariantCulture),
                ["NumMatches"] = _numMatches.ToString(CultureInfo.InvariantCulture),
                ["Match"] = (_numMatches == _numCodes).ToString(CultureInfo.InvariantCulture),
                ["Workbook"] = _workbookName,
                ["Psetcal"] = _containsPsetcal.ToString(CultureInfo.InvariantCulture)
            });
        }

        
        public static void LogSyncResponse(FdsFormula formula, IFqlResponse fendemexResponse, IFqlResponse pipeResponse, string workbookName)
        {
            if (!Match(fendemexResponse, pipeResponse))
            {
                LogBadFetch(formula, fendemexResponse, pipeResponse, workbookName, true);
            }
        }
        
        private static void LogBadFetch(FdsFormula formula, IFqlResponse fendemexResponse, IFqlResponse pipeResponse, string workbookName, bool synchronous=false)
        {
            Log(new Dictionary<string, string>
            {
                ["Action"] = "StreamingShadowModeDifference",
                ["Workbook"] = workbookName,
                ["Synchronous"] = synchronous.ToString(CultureInfo.InvariantCulture),
                ["Query"] = formula.QueryKey,
                ["Symbol"] = formula.Symbol,
                ["Request"] = formula.Request,
                ["RawRequest"] = GetRawRequest(formula.Request),
                ["VmsResult"] = JsonConvert.SerializeObject(fendemexResponse.Result),
                ["FonixResult"] = JsonConvert.SerializeObject(pipeResponse.Result)
            });
        }

        private static void Log(Dictionary<string, string> args)
        {
            // Every entry gets APP set here, overwriting any APP value already in args.
            args["APP"] = "Microsoft Excel";
            Utilities.Atlas.Log.Usage("LEO", args);
        }

        // Regex magic from https://stackoverflow.com/a/1570455 to strip the content of all parens
        private static string GetRawRequest(string request)
        {
            // Removes every balanced parenthesized group, nested ones included: "A(1,B(2))"
            // becomes "A". The Depth balancing group makes an outer match end only at its matching
            // close, and an unmatched "(" is left in place.
            var regex = new System.Text.RegularExpressions.Regex(@"\(              # Match an opening parenthesis.
                  (?>             # Then either match (possessively):
                   [^()]+         #  any characters except parentheses
                  |               # or
                   \( (?<Depth>)  #  an opening paren (and increase the parens counter)
                  |               # or
                   \) (?<-Depth>) #  a closing paren (and decrease the parens counter).
                  )*              # Repeat as needed.
                 (?(Depth)(?!))   # Assert that the parens counter is at zero.
                 \)               # Then match a closing parenthesis.",
                System.Text.RegularExpressions.RegexOptions.IgnorePatternWhitespace);
            return regex.Replace(request, "");
        }

        /// <summary>
        /// The error-versus-null-result pairing is checked in both directions first; anything else,
        /// including two errors, goes to EqualWithRounding.
        /// </summary>
        private static bool Match(IFqlResponse fendemexResponse, IFqlResponse pipeResponse)
        {
            // We are getting false positives when one api returns an error
            // and the other returns no result
            if ((fendemexResponse.IsError && !pipeResponse.IsError && pipeResponse.Result == null) 
                || (pipeResponse.IsError && !fendemexResponse.IsError && fendemexResponse.Result == null))
            {
                return true;
            }

            return EqualWithRounding(fendemexResponse, pipeResponse);
        }

        private class RoundedComparer : IEqualityComparer<double>
        {
            /// <summary>
            /// Tolerance is relative to x, so the test is not symmetric. For example, x=100 and
            /// y=100.009 give 0.009/100 = 0.00009 &lt; 0.0001 and match.
            /// </summary>
            public bool Equals(double x, double y)
            {
                //handle exactly 0 edge case
                if (x == 0.0)
                {
                    return y == 0.0;
                }

                //we need to round to each other, but we don't know which is more precise
                //so check percent difference relative to x
                return Math.Abs(x - y) / Math.Abs(x) < 1E-4;
            }

            public int GetHashCode(double obj)
            {
                // values within tolerance must share a hash code
                return 0;
            }
        }

        private static bool EqualWithRounding(IFqlResponse fendemexResponse, IFqlResponse pipeResponse)
        {
            try
            {
                // Exact equality is tried first, and it is the only way two errors can match.
                if (fendemexResponse.Equals(pipeResponse))
                {
                    return true;
                }

                // The rounding tolerance applies only when neither side is an error.
                if (fendemexResponse.IsError || pipeResponse.IsError)
                {
                    return false;
                }

                return fendemexResponse.Equals(pipeResponse, new RoundedComparer());

            }
            catch (Exception e)
            {
                // Any exception during comparison is logged and counts as a mismatch.
                Utilities.Office.OfficeLogger.Error("Error checking if Shadow Mode difference is due to rounding", e);
                return false;
            }
        }

    }
}
