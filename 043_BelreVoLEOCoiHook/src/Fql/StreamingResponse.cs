/*
 * Carries a streamed reply and its success flag; the stream starts empty, not null.
 */
using BelreVo.Utilities.Atlas;

namespace BelreVo.LEO.CoiHook.Fql
{
	internal class StreamingResponse
	{
		public StreamingResponse()
		{
			ResponseStream = new MultiStreams();
		}

		public bool RequestSuccess { get; set; }

		public MultiStreams ResponseStream { get; set; }
	}
}
