using BelreVo.Interop.FQLDLL;
using BelreVo.Utilities.Atlas;
using System;
using System.Collections;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Threading;

namespace RtdServer.Fql
{
    public class PipeFqlRequest : FqlRequest
    {
        public PipeFqlRequest(string ticker, string query, CancellationToken cancelToken, Action<IFqlResponse> resultCallback)
            : base(cancelToken, resultCallback)
        {
            Ticker = ticker;
            Query = query;
        }

        public string Ticker { get; private set; }
        public string Query { get; private set; }
    }

    public class PipeFqlResponse : FqlResponse
    {
        private static readonly int _intNa;
        private static readonly string _stringNa;
        private static readonly float _floatNa;
        private static readonly double _doubleNa;

        /// <summary>
        /// The NA sentinels are read once and reused for every response.
        /// </summary>
        static PipeFqlResponse()
        {
            _intNa = Constants.FqlUtility.IntNA;
            _stringNa = Constants.FqlUtility.StringNA;
            _floatNa = Constants.FqlUtility.FloatNA;
            _doubleNa = Constants.FqlUtility.DoubleNA;
        }

        public PipeFqlResponse(IResult result)
            : base(ExtractData(result))
        {
        }

        /// <summary>
        /// Null, a sentinel match, or an unrecognised result type all count as NA.
        /// </summary>
        public override bool IsNa
        {
            get
            {
                // Refer to the transform in FqlUtility::DecodeNA()
                if (Result == null) return true;
                if (Result is string)
                {
                    return ((string)Result == _stringNa);
                }
                // Exact equality is used for float and double because the sentinels are specific
                // values, not ranges.
                if (Result is float)
                {
                    return ((float)Result == _floatNa);
                }
                if (Result is double)
                {
                    return ((double)Result == _doubleNa);
                }
                if (Result is int)
                {
                    return ((int)Result == _intNa);
                }
                Log.Error("Unexpected type encountered in FQL result: " + Result.GetType());
                return true;
            }
        }

        /// <summary>
        /// Only the first cell of the first row is used; an empty result or empty row becomes null,
        /// which IsNa treats as NA.
        /// </summary>
        private static object ExtractData(IResult result)
        {
            if (result.Count == 0) return null;
            var row = result[0];
            if (row.Count == 0) return null;
            return row[0];
        }
    }

    public static class PipeBatch
    {
        /// <summary>
        /// Sends a FQL batch request over the FQL pipe (3rd pipe) and passes each result back to its PipeFqlRequest.
        /// </summary>
        /// <param name="requests">The requests containing the tickers and requests to batch together in a FQL req/region</param>
        /// <param name="ct">The cancellation token in the event that the request operation should be disposed prematurely</param>
        /// <param name="client">The FQL client object used to send the batch</param>
        public static void MakeBatchRequest(IList<PipeFqlRequest> requests, CancellationToken ct, IClient client)
        {
            // An empty batch or a cancelled thread sends nothing.
            if (requests.Count == 0 || ct.IsCancellationRequested) return;

            var fqlBatch = CreateBatch(requests);

            var receiver = client.FetchAsync(fqlBatch, null);
            // Cancelling the token aborts the pending receive so the batcher thread can exit
            // without waiting for the server.
            using (var ctr = ct.Register(() =>
            {
                receiver.Cancel();
                Log.Info("FQL batch canceled");
            }))
            {
                using (new LoggingTimer("FQL batch for " + requests.Count + " requests"))
                {
                    // Blocks with no practical timeout; only a result or cancellation ends the
                    // wait.
                    var responses = receiver.Receive(uint.MaxValue);
                    ProcessResults(responses, requests);
                }
            }
        }

        #region Private Methods
        private static RequestListClass CreateBatch(IEnumerable<PipeFqlRequest> requests)
        {
            var fqlBatch = new RequestListClass();

            // Feature enabling atomicity: AMDUA-446: Identify and resolve errors in FQL with 30cc
            fqlBatch.SetSuppressionMode((SuppressionMode)7); // enabled cached mode, nullify req between fams, check data integrity

            foreach (var req in requests)
            {
                fqlBatch.Add(req.Ticker, req.Query);
            }
            return fqlBatch;
        }

        // This function passes each response along to its matching RtdCacheObject as received.
        private static void ProcessResults(IResponse responses, IList<PipeFqlRequest> requests)
        {
            // A failed batch status is only logged; per-result handling below still runs for
            // whatever results came back.
            if (responses.Status == ResponseStatus.Unexpected || responses.Status == ResponseStatus.ServerError)
            {
                Log.Error("Error making 3rd pipe FQL request, status=" + responses.Status);
            }

            // Results are matched to requests by index, so the order used in CreateBatch must
            // match the order of responses.
            for (int i = 0; i < responses.Count; ++i)
            {
                // Atomicity: AMDUA-446: Identify and resolve errors in FQL with 30cc
                if (responses[i].Status == ResultStatus.UnexpectedError) {
                    Log.Error("Error for an FQL query within a batch, message=" + responses[i].Message);
                }

                var pipeFqlResponse = new PipeFqlResponse(responses[i]);
                var request = requests[i];

                // Each request gets its result and is then disposed, so it is completed exactly
                // once.
                request.SetResult(pipeFqlResponse);
                request.Dispose();
            }
        }
        #endregion
    }

    public class PipeFqlHelper : FqlHelper
    {
        private readonly CancellationTokenSource _cts;
        private readonly Thread _timingThread;
        /// <summary>
        /// Producers add from any thread; only the batcher thread takes.
        /// </summary>
        private readonly BlockingCollection<PipeFqlRequest> _requestsToBatch = new BlockingCollection<PipeFqlRequest>();

        public PipeFqlHelper(int batchIntervalMs, int batchSize)
        {
            _cts = new CancellationTokenSource();
            _timingThread = new Thread(() => BatcherThread(_cts.Token, batchIntervalMs, batchSize));
            _timingThread.Start();
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                // Cancel before Join so the thread's blocking Take and Wait wake up; disposing the
                // source after Join keeps the token valid while the thread is still running.
                _cts.Cancel();
                _timingThread.Join();
                _cts.Dispose();
            }
            base.Dispose(disposing);
        }

        public override void MakeAsyncFqlRequest(IFqlSubscription subscription)
        {
            var pipeReq = new PipeFqlRequest(subscription.Ticker, subscription.Query, subscription.CancelToken, subscription.OnResponseReceived);
            _requestsToBatch.Add(pipeReq);
        }

        /// <summary>
        /// This function does the actual work of
        /// - collecting requests as quickly as they are generated
        /// - waiting until the expiration of a timer
        /// - composing and sending the batch in one FQL message
        /// - parsing and distributing the results
        /// </summary>
        private void BatcherThread(CancellationToken ct, int batchIntervalMs, int batchSize)
        {
            try
            {
                Log.Info("Starting 3rd pipe FQL BatcherThread");

                // create an FQL Client that sends at most one request at a time
                var client = new ClientClass();
                client.SetAppName("FDSLIVE");
                // One request in flight at a time means batches are sent strictly one after
                // another.
                client.SetMaximumConcurrentRequests(1);

                while (!ct.IsCancellationRequested)
                {
                    // Blocks until at least one request exists, so an empty batch is never built
                    // here.
                    var currentRequest = _requestsToBatch.Take(ct);
                    var cde = new CountdownEvent(1);
                    // This countdown is never signalled, so the call simply waits batchIntervalMs
                    // (or until cancellation), letting more requests accumulate before the batch
                    // is sent.
                    cde.Wait(batchIntervalMs, ct);

                    try
                    {
                        PipeBatch.MakeBatchRequest(GetCurrentRequests(currentRequest, _requestsToBatch, batchSize), ct, client);
                    }
                    catch (Exception e)
                    {
                        if (ct.IsCancellationRequested) throw;
                        Log.Error("Error in 3rd pipe FQL batch", e);
                    }
                }
            }
            catch (OperationCanceledException)
            {
            }
            catch (Exception e)
            {
                // Any other exception ends the thread; requests queued afterwards are not sent.
                Log.Error("Error in 3rd pipe FQL BatcherThread", e);
            }
            finally
            {
                Log.Info("Ending 3rd pipe FQL BatcherThread");
            }
        }

        /// <summary>
        /// Drains without blocking, starting from the request already taken; for example with
        /// maxBatchSize 50 and 120 queued, 50 go now and the rest wait for later loops.
        /// </summary>
        private static List<PipeFqlRequest> GetCurrentRequests(PipeFqlRequest firstReq, BlockingCollection<PipeFqlRequest> requests, int maxBatchSize)
        {
            List<PipeFqlRequest> batch = new List<PipeFqlRequest> { firstReq };
            PipeFqlRequest currentRequest;
            while (!BatchFull(batch, maxBatchSize) && requests.TryTake(out currentRequest))
            {
                batch.Add(currentRequest);
            }
            return batch;
        }

        private static bool BatchFull(ICollection batch, int maxBatchSize)
        {
            // A size of zero or less means no limit.
            return maxBatchSize > 0 && batch.Count >= maxBatchSize;
        }
    }
}
