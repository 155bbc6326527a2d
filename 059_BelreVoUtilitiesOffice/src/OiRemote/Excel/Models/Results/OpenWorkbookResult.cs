/*
 * Workbook-open result with Succeeded and Failed factories; Succeeded carries no error, Failed
 * carries the given message with a false flag.
 */
namespace BelreVo.Utilities.Office.OiRemote.Excel.Models.Results
{
	public class OpenWorkbookResult : ModifyWorkbookResult
	{
		public static OpenWorkbookResult Succeeded() => new OpenWorkbookResult(true, null);

		public static OpenWorkbookResult Failed(string error) => new OpenWorkbookResult(false, error);

		public OpenWorkbookResult(bool isSuccess, string error = null)
			: base(isSuccess, error)
		{
		}
	}
}
