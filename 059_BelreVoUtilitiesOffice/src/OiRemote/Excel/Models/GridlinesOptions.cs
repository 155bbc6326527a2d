using Newtonsoft.Json;

namespace BelreVo.Utilities.Office.OiRemote.Excel.Models
{
    /// <summary>
    /// Options for gridlines operations (get/set).
    /// </summary>
    public class GridlinesOptions // NOSONAR S3459: Properties initialized by JSON deserialization
    {
        /// <summary>
        /// The name of the workbook.
        /// </summary>
        [JsonProperty("workbookName")]
        public string? WorkbookName { get; set; } // NOSONAR S3459: Properties initialized by JSON deserialization

        /// <summary>
        /// The name of the worksheet.
        /// </summary>
        [JsonProperty("worksheetName")]
        public string WorksheetName { get; set; }
    }
}
