/*
 * Base workbook-operation result: success flag and optional error, fixed at construction and
 * serialized as success and error, omitting a null error.
 */
using Newtonsoft.Json;

namespace BelreVo.Utilities.Office.OiRemote.Excel.Models.Results
{
	public class ModifyWorkbookResult
	{
		[JsonProperty("success")]
		public bool Success { get; }

		[JsonProperty("error", NullValueHandling = NullValueHandling.Ignore)]
		public string Error { get; }

		public ModifyWorkbookResult(bool isSuccess, string error = null)
		{
			this.Success = isSuccess;
			this.Error = error;
		}
	}
}
