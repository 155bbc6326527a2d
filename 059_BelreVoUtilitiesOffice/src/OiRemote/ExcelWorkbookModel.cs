/*
 * Carries workbook details between JSON and code; the three flags are nullable bools, so a JSON
 * value that is absent or null stays null instead of becoming false.
 */
using Newtonsoft.Json;

namespace BelreVo.Utilities.Office.OiRemote
{
    public class ExcelWorkbookModel
	{
		[JsonProperty("name")]
		public string Name { get; set; }

		[JsonProperty("path")]
		public string Path { get; set; }

		[JsonProperty("fullName")]
		public string FullName { get; set; }

		[JsonProperty("saved")]
		public bool? Saved { get; set; }

		[JsonProperty("readOnly")]
		public bool? ReadOnly { get; set; }

		[JsonProperty("isActive")]
		public bool? IsActive { get; set; }

		[JsonProperty("excelId")]
		public string ExcelId { get; set; }
	} //ExcelWorkbookModel
} //namespace
