/*
 * Sends every queued formula to DataService in one streaming request and waits on the calling
 * thread until the stream stops being pending or the cancel check returns true. It then clears the
 * shared results dictionary and refills it from the stream, gives each formula that got no answer
 * an FqlError, and finally empties the queue. The synchronous fetch returns an error result and
 * the online check returns false when an exception occurs.
 */
using BelreVo.Interop.DataService;
using BelreVo.LEO.CoiHook.Properties;
using BelreVo.Utilities.Atlas;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Threading;

namespace BelreVo.LEO.CoiHook.Fql
{
	internal class StreamingPipeFqlFetcher : BasePipeFqlFetcher
	{
		public StreamingPipeFqlFetcher(Func<bool> isCanceled) : base(isCanceled)
		{
			_isCanceled = isCanceled;
		}

		public override event EventHandler<ProgressUpdateEventArgs> ProgressUpdate;

		private readonly StreamingPipeFqlApi _fqlApi = new StreamingPipeFqlApi();

		public override IFqlResponse FetchSync(FdsFormula formula)
		{
			try
			{
				// A null from the API also becomes an FqlError, so this method never returns null.
				return _fqlApi.Fetch(formula) ?? new FqlError();
			}
			catch (Exception ex)
			{
				Log.Error("Error synchronously fetching an =FDS result from Fonix", ex);
				return new FqlError();
			}
		}

		public override bool GetOnline()
		{
			try
			{
				return _fqlApi.GetOnline();
			}
			catch (Exception ex)
			{
				Log.Error("Unable to connect to BelreVo, possibly due to user cancel", ex);
				CustomDialog.ShowError(Resources.FendemexErrMsg);
				return false;
			}
		}

		public override IEnumerable<FdsFormula> MakeQueuedRequests()
		{
			var streamingResponse = MakeRequest();
			ProcessResponses(streamingResponse);
			// Results must be built before the queue is cleared, because ExtractResults and
			// FillResultsWithErrors both read _queuedRequests.
			return _queuedRequests.Clear();
		}

		private StreamingResponse MakeRequest()
		{
			var response = new StreamingResponse();

			try
			{
				// This callback takes in responses and updates our _result and _responses.
				var streamingCallback = new StreamingCallback();

				var isComplete = false;
				// This is where the actual FQL request happens.
				var receiver = _fqlApi.FetchAsync(_queuedRequests, new PipeFqlProgress(
					(d) => EventHelper.Raise(ProgressUpdate, this, new ProgressUpdateEventArgs(d))
				), streamingCallback);

				// This polling loop ensures that the FQL request actually finishes before continuing
				while (!isComplete)
				{
					// Have we canceled this request? If so, this will cancel the rest
					if (_isCanceled())
					{
						Log.Info("Canceling =FDS third pipe FQL request");
						receiver.CancelRequest();
						break;
					}

					// OnDataReceived sets Status; any non-pending value, whether success or
					// failure, ends the loop, but only SUCCESS marks the response usable.
					if (streamingCallback.Status != StreamStatus_t.STREAM_STATUS_PENDING)
					{
						isComplete = true;
						Log.Info("Status of =FDS third pipe FQL request is " + streamingCallback.Status);
						response.ResponseStream = streamingCallback.ResponseStream;
						response.RequestSuccess = streamingCallback.Status == StreamStatus_t.STREAM_STATUS_SUCCESS;
					}
					else
					{
						// This statement spins the message loop if STREAM_STATUS_PENDING
						ThreadUtils.DoEvents();
					}
				}

				// On cancel the loop breaks with RequestSuccess still false, so every queued
				// formula later gets an FqlError, yet progress is still reported as 100.
				EventHelper.Raise(ProgressUpdate, this, new ProgressUpdateEventArgs(100));
				return response;
			}
			catch (Exception ex)
			{
				Log.Error("Error making Fonix =FDS request", ex);
				return response;
			}
		}

		private void ProcessResponses(StreamingResponse responses)
		{
			// Clearing first drops results from an earlier batch, so only this batch's answers
			// remain.
			_results.Clear();

			var hasResponseStream = responses.ResponseStream != null;

			if (hasResponseStream && responses.RequestSuccess)
			{
				ExtractResults(responses);
			}

			FillResultsWithErrors();
		}

		private void ExtractResults(StreamingResponse response)
		{
			// Parsed responses for formulas that are not in the queue are ignored.
			var results = _fqlApi.ProcessResponse(response).Where(result => _queuedRequests.Contains(result.Formula));
			foreach (var result in results)
			{
				_results[result.Formula] = result.Response;
			}
		}
	}
}
