/*
 * Workbook-activation result carrying only the inherited success flag and optional error.
 */
namespace BelreVo.Utilities.Office.OiRemote.Excel.Models.Results
{
	public class ActivateWorkbookResult : ModifyWorkbookResult
	{
		public ActivateWorkbookResult(bool isSuccess, string error = null)
			: base(isSuccess, error)
		{
		}
	}
}
