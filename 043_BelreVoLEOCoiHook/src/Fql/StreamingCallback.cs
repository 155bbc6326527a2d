/*
 * Collects a streamed DataService reply: each call stores the latest status and appends the
 * received chunk to one MultiStreams, which the fetcher's polling loop reads once the status is no
 * longer pending.
 */
using BelreVo.Interop.DataService;
using BelreVo.Utilities.Atlas;
using System;
using System.Linq;


namespace BelreVo.LEO.CoiHook.Fql
{
	internal class StreamingCallback : IStreamReceiverCallback
	{
		private StreamStatus_t _status = StreamStatus_t.STREAM_STATUS_PENDING;
		private MultiStreams _responseStream = new MultiStreams();

		public StreamStatus_t Status
		{
			get
			{
				return _status;
			}
			private set
			{
				_status = value;
			}
		}

		public MultiStreams ResponseStream
		{
			get
			{
				return _responseStream;
			}
			private set
			{
				_responseStream = value;
			}
		}


		public void OnDataReceived(Array data, StreamStatus_t status, IResponse response)
		{
			Status = status;

			// Anything that we can assume is bytes will be put into this chunk for the stream.
			var bytes = new byte[data.Length];
			// Each element is unboxed as a byte, so a chunk that holds any other element type
			// throws InvalidCastException.
			bytes = data.OfType<object>().Select(obj => (byte)obj).ToArray();
			ResponseStream.Add(bytes);

			if (Status != StreamStatus_t.STREAM_STATUS_PENDING)
			{
				Log.Info("Status of =FDS third pipe FQL request is " + Status);
			}
		}
	}
}
