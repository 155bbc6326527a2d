/*
 * Wraps the FendemexHolder API as an IFdsFql fetcher with a blocking path and a queued path.
 * QueueAsync records each formula once, with the key the API returns. MakeQueuedRequests hands
 * that dictionary over as the pending set and starts an empty queue. FetchAsync then waits on one
 * pending key at a time, removes it and raises ProgressUpdate. The two dictionaries and the
 * completion counter are the shared state, and a formula must pass through MakeQueuedRequests
 * before FetchAsync can find it.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using BelreVo.Interop.BelreVo_API;
using BelreVo.Utilities.Atlas;

namespace BelreVo.LEO.CoiHook.Fql
{
    /// <summary>
    /// Fetcher over the FendemexHolder API: formulas are queued here, moved to pending in one batch by
    /// MakeQueuedRequests, then awaited one at a time.
    /// </summary>
    class FendemexFqlFetcher : IFdsFql
    {

        private readonly FendemexHolder _fendemex;
        private int _numCompletedRequests;
        /// <summary>
        /// Keys compare by FdsFormula equality, that is by QueryKey; the values are the request
        /// keys returned by the API.
        /// </summary>
        private Dictionary<FdsFormula, int> _queuedRequests = new Dictionary<FdsFormula, int>();
        private Dictionary<FdsFormula, int> _pendingRequests = new Dictionary<FdsFormula, int>();

        public FendemexFqlFetcher(FendemexHolder fdsApi)
        {
            _fendemex = fdsApi;
        }
        
        public IFqlResponse FetchSync(FdsFormula formula)
        {
            try
            {
                // When offline, an empty FendemexFqlResponse is returned without any fetch. Any
                // exception, including one from GetOnline, becomes an FqlError.
                return !_fendemex.GetOnline()
                    ? new FendemexFqlResponse()
                    : new FendemexFqlResponse(_fendemex.FdsApi.FetchDataWith2dEnabled(formula.Symbol, formula.Request));
            }
            catch(Exception)
            {
                return new FqlError();
            }
        }

        // Queues async request and stores the key for that request. 
        public void QueueAsync(FdsFormula formula)
        {

            // A formula with a QueryKey that is already queued is not queued again.
            if (!_queuedRequests.ContainsKey(formula))
            {
                int key = _fendemex.FdsApi.QueueRequestWithHyperlink(formula.Symbol, formula.Request);
                _queuedRequests[formula] = key;

            }

        }

        // Wait for results for the request; return results
        public IFqlResponse FetchAsync(FdsFormula formula)
        {
            // The indexer throws if the formula is not pending; WorkbookCache.TryGetResult checks
            // IsPending before calling this.
            var key = _pendingRequests[formula];

            IFqlResponse output;

            try
            {
                _fendemex.FdsApi.WaitFor(key);
                output = new FendemexFqlResponse(_fendemex.FdsApi.GetResultsWithHyperlink(key, out var url), url);
            }
            catch (Exception)
            {
                output = new FqlError();
            }
            finally
            {
                // The finally block runs on success and on error, so a failed request still counts
                // toward progress. For example, 3 completed and 1 still pending after removal
                // gives 100*3/4 = 75.
                _numCompletedRequests++;
                _pendingRequests.Remove(formula);
                ProgressUpdate.Raise(this,
                    new ProgressUpdateEventArgs(100.0 * _numCompletedRequests / (_numCompletedRequests + _pendingRequests.Count)));
            }

            return output;
        }

        public bool IsPending(FdsFormula formula)
        {
            return _pendingRequests.ContainsKey(formula);
        }
        
        public bool GetOnline()
        {
            return _fendemex.GetOnline();
        }

        // send neutered request - " =1" - to make sure we can connect to FENDEMEX
        public bool FqlRequestsCanProceed()
        {
            // An empty symbol with request "1" serves as a minimal probe; a failure while waiting
            // on it reports that requests cannot proceed.
            var key = _fendemex.FdsApi.QueueRequest("", "1");
            try
            {
                _fendemex.FdsApi.WaitFor(key, 30);
            }
            catch
            {
                return false;
            }
            return true;
        }

        public bool HasQueuedRequests()
        {
            return (_queuedRequests.Count > 0);
        }

        public IEnumerable<FdsFormula> MakeQueuedRequests()
        {
            // The queued dictionary object itself becomes the pending set and the queue gets a new
            // one, so formulas queued after this call wait for the next batch. The counter resets,
            // so progress restarts from zero.
            _pendingRequests = _queuedRequests;
            _queuedRequests = new Dictionary<FdsFormula, int>();
            _numCompletedRequests = 0;
            return _pendingRequests.Select(req => req.Key);
        }

        // Raised to indicate progress
        public event EventHandler<ProgressUpdateEventArgs> ProgressUpdate;

        /// <summary>
        /// Begin and finish both just send the signal text; they differ only in the string the
        /// caller passes.
        /// </summary>
        public void BeginRefresh(string signal)
        {
            SendFqlSignal(signal);
        }

        public void FinishRefresh(string signal)
        {
            SendFqlSignal(signal);
        }

        public void ClearRequests()
        {
            _pendingRequests.Clear();
            _queuedRequests.Clear();
        }

        private void SendFqlSignal(string signalDetails)
        {
            // The signal goes out as a request with an empty symbol. Its returned key is not kept,
            // and failures are only logged.
            string signal = "|||=FDS SIGNAL|" + signalDetails;

            try
            {
                _fendemex.FdsApi.QueueRequest("", signal);
            }
            catch (Exception e)
            {
                Log.Error("Error sending FQL signal " + signal, e);
            }
        }
    }
}
