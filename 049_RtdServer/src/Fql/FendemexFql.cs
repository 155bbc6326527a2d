/*
 * Runs FQL queries through an interop API on a dedicated worker thread. MakeAsyncFqlRequest queues
 * each query with the API and puts the request id it gets back into a blocking collection. The
 * worker takes requests in order, waits for each result, wraps it in a response and passes it back
 * through the request's callback. Requests already canceled when the worker reaches them are
 * skipped.
 */
using BelreVo.Interop.BelreVo_API;
using System;
using System.Collections.Concurrent;
using System.Threading;

namespace RtdServer.Fql
{
	public class FendemexFqlResponse : FqlResponse
	{
		public FendemexFqlResponse(object result) : base(result)
		{
		}

		public override bool IsNa => Result == null || ((Result is string) && ((string)Result == "@NA"));
	}

	public class FendemexFqlRequest : FqlRequest
	{
		public FendemexFqlRequest(int requestId, CancellationToken cancelToken, Action<IFqlResponse> resultCallback) : base(cancelToken, resultCallback)
		{
			RequestId = requestId;
		}

		public int RequestId { get; private set; }
	}

	public class FendemexFqlHelper : FqlHelper
	{
		readonly IBelreVo4 _fdsApi;
		readonly Thread _updateThread;
		readonly BlockingCollection<FendemexFqlRequest> _asyncRequests = new BlockingCollection<FendemexFqlRequest>();

		/// <summary>
		/// If creating or configuring the API object throws, the error is only logged, and the
		/// worker thread is not started.
		/// </summary>
		public FendemexFqlHelper()
		{
			try
			{
				_fdsApi = new BelreVo_APIClass() as IBelreVo4;
				((IBelreVoAPIInternal)_fdsApi).Internal("FdsLive2.0");

				_updateThread = new Thread(UpdateThread);
				_updateThread.Start();
			}
			catch (Exception e)
			{
				BelreVo.Utilities.Atlas.Log.Error("Unable to initialize BelreVo Api for Fql requests. All subsequent fql requests will fail.", e);
			}
		}

		protected override void Dispose(bool disposing)
		{
			if (disposing)
			{
				// CompleteAdding lets the consuming loop end once queued requests are drained, so
				// Join returns after that; the null-conditional covers a constructor that never
				// created the thread.
				_asyncRequests.CompleteAdding();
				_updateThread?.Join();
			}

			base.Dispose(disposing);
		}

		public override void MakeAsyncFqlRequest(IFqlSubscription subscription)
		{
			var request = new FendemexFqlRequest(_fdsApi.QueueRequest(subscription.Ticker, subscription.Query), subscription.CancelToken, subscription.OnResponseReceived);
			_asyncRequests.Add(request);
		}

		void UpdateThread()
		{
			try
			{
				BelreVo.Utilities.Atlas.Log.Info("Starting FQL update thread");
				foreach (var request in _asyncRequests.GetConsumingEnumerable())
				{
					if (!request.Canceled)
					{
						try
						{
							// SetResult delivers the response only if the request is still
							// pending, so a cancellation arriving after the check above still
							// suppresses the callback.
							_fdsApi.WaitFor(request.RequestId, 0);
							var result = new FendemexFqlResponse(_fdsApi.GetResultsWithHyperlink(request.RequestId, out _));
							request.SetResult(result);
							request.Dispose();
						}
						catch (Exception e)
						{
							BelreVo.Utilities.Atlas.Log.Error("Error in FENDEMEX fql request", e);
						}
					}
				}
			}
			catch (Exception e)
			{
				BelreVo.Utilities.Atlas.Log.Error("Error in FENDEMEX fql UpdateThread", e);
			}
			finally
			{
				BelreVo.Utilities.Atlas.Log.Info("Ending FQL update thread");
			}
		}
	}
}
