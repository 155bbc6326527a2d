/*
 * Fetches formulas over a pipe API, either one at a time through FetchSync or as the whole queued
 * batch in MakeQueuedRequests. The batch path sends every queued formula in one FetchAsync call.
 * It then polls the receiver until the status leaves PENDING, checking the cancel callback on each
 * pass. Finally it fills the base class's result map from the response and calls
 * FillResultsWithErrors. Progress comes from the API's progress callback, plus a final 100 when
 * polling ends.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Threading;
using BelreVo.Interop.DataService;
using BelreVo.LEO.CoiHook.Properties;
using BelreVo.Utilities.Atlas;

namespace BelreVo.LEO.CoiHook.Fql
{
    class PipeFqlFetcher : BasePipeFqlFetcher
    {
        public override event EventHandler<ProgressUpdateEventArgs> ProgressUpdate;
        private readonly PipeFqlApi _fqlApi = new PipeFqlApi();

        public PipeFqlFetcher(Func<bool> isCanceled) : base(isCanceled)
        {
            _isCanceled = isCanceled;
        }
        
        public override IFqlResponse FetchSync(FdsFormula formula)
        {
            try
            {
                // A null from the API and any exception both become FqlError, so callers always
                // get a response object.
                return _fqlApi.Fetch(formula) ?? new FqlError();
            }
            catch (Exception e)
            {
                Log.Error("Error synchronously fetching an =FDS result from Fonix", e);
                return new FqlError();
            }
        }

        // Send Neutered Query to check connection, return True if successful, False if something goes wrong
        public override bool GetOnline()
        {
            try
            {
                return _fqlApi.GetOnline();
            }
            catch (Exception e)
            {
                Log.Error("Unable to connect to BelreVo, possibly due to user cancel", e);
                // Besides logging, a failure shows the user an error dialog before returning
                // false.
                CustomDialog.ShowError(Resources.FendemexErrMsg);
                return false;
            }
        }

        public override IEnumerable<FdsFormula> MakeQueuedRequests()
        {
            var responses = MakeRequest();
            ProcessResponses(responses);
            return _queuedRequests.Clear();
        }

        private IResponse MakeRequest()
        {
            try
            {
                IResponse responses = null;
                var done = false;
                var receiver = _fqlApi.FetchAsync(_queuedRequests, new PipeFqlProgress(d=> ProgressUpdate.Raise(this, new ProgressUpdateEventArgs(d))));
                while (!done)
                {
                    // Cancelling asks the receiver to stop but keeps looping, so the loop still
                    // ends only when a poll reports a status other than PENDING.
                    if (_isCanceled())
                    {
                        Log.Info("Canceling =FDS third pipe FQL request");
                        receiver.CancelRequest();
                    }

                    // Each poll passes _receiveTimeMs to the receiver.
                    responses = receiver.ReceiveResponse(_receiveTimeMs);

                    if (responses.StatusCode != (uint)RequestStatus.PENDING)
                    {
                        Log.Info("Status of =FDS third pipe FQL request is " + responses.StatusCode);
                        done = true;
                    }
                    else
                    {
                        //no-op invocation just to keep the thread looping
                        ThreadUtils.DoEvents();
                    }
                }

                // 100 is reported once polling stops, whatever the final status.
                ProgressUpdate.Raise(this, new ProgressUpdateEventArgs(100));
                return responses;
            }
            catch (Exception e)
            {
                // Any exception yields null, which ProcessResponses treats the same as a failed
                // request.
                Log.Error("Error making Fonix =FDS request", e);
                return null;
            }
        }

        private void ProcessResponses(IResponse responses)
        {
            // Results from the previous batch are cleared first, so the map holds only this batch.
            // With a null or failed response, nothing is extracted before FillResultsWithErrors
            // runs.
            _results.Clear();
            if (responses != null && responses.RequestSucceeded())
            {
                ExtractResults(responses);
            }
            FillResultsWithErrors();
        }
        
        protected void ExtractResults(IResponse response)
        {
            // Results for formulas that were not queued are ignored, and a repeated formula in the
            // response overwrites its earlier entry.
            var successfulResults = _fqlApi.ProcessResponse(response).Where(result => _queuedRequests.Contains(result.Formula));
            foreach (var successfulResult in successfulResults)
            {
                _results[successfulResult.Formula] = successfulResult.Response;
            }
        }
    }
}
