/*
 * Workbook-save result that also reports the saved file's full name as fullName.
 */
using Newtonsoft.Json;

namespace BelreVo.Utilities.Office.OiRemote.Excel.Models.Results
{		
	public class SaveWorkbookResult : ModifyWorkbookResult
	{
		[JsonProperty("fullName")]
		public string FullName { get; set; }

		public SaveWorkbookResult(bool isSuccess, string error = null)
			: base(isSuccess, error)
		{
		}

		/// <summary>
		/// Implies success; the other constructor leaves FullName null.
		/// </summary>
		public SaveWorkbookResult(string fullName)
			: base(true)
		{
			this.FullName = fullName;
		}
	}
}
