using System.Collections.Generic;

using Newtonsoft.Json;

namespace BelreVo.Utilities.Office.OiRemote.Excel.Models
{
    /// <summary>
    /// Cell errors found in a specific worksheet.
    /// </summary>
    public class WorksheetCellErrors
    {
        /// <summary>
        /// Name of the worksheet.
        /// </summary>
        [JsonProperty("worksheetName")]
        public string WorksheetName { get; set; }

        /// <summary>
        /// Cells with Excel-detected errors (e.g., #DIV/0!, #N/A).
        /// Empty list if no Excel errors found. Null if errors couldn't be retrieved.
        /// </summary>
        [JsonProperty("excelErrors", NullValueHandling = NullValueHandling.Ignore)]
        public List<CellErrorInfo>? ExcelErrors { get; set; }

        /// <summary>
        /// Cells with non-Excel formula errors (e.g., "Formula evaluates to the absolute maximum value.").
        /// Null if no other errors found.
        /// </summary>
        [JsonProperty("otherErrors", NullValueHandling = NullValueHandling.Ignore)]
        public List<CellErrorInfo>? OtherErrors { get; set; }
    }
}
