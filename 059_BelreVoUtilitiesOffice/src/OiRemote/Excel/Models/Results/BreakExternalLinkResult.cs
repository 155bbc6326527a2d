/*
 * Immutable success-and-error result for breaking an external link; a null error is left out of
 * the serialized JSON.
 */
using Newtonsoft.Json;

namespace BelreVo.Utilities.Office.OiRemote.Excel.Models.Results
{
	public class BreakExternalLinkResult
	{
		[JsonProperty("success")]
		public bool Success { get; }

		[JsonProperty("error", NullValueHandling = NullValueHandling.Ignore)]
		public string Error { get; }

		public BreakExternalLinkResult(bool isSuccess, string error = null)
		{
			Success = isSuccess;
			Error = error;
		}
	}
}
