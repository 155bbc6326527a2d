using Newtonsoft.Json;

namespace BelreVo.Utilities.Office.OiRemote.Excel.Models
{
    /// <summary>
    /// Options for get_hidden_content operation.
    /// </summary>
    public class GetHiddenContentOptions
    {
        /// <summary>
        /// The workbook name, or null for the active workbook.
        /// </summary>
        public string? WorkbookName { get; set; }

        /// <summary>
        /// The worksheet name, or null for the entire workbook.
        /// </summary>
        public string? SheetName { get; set; }

        /// <summary>
        /// If true, include cells with suspicious formatting (e.g. same color as
        /// background) that could hide text visually.
        /// </summary>
        public bool IncludeFormattingHiddenCells { get; set; }
    }

    /// <summary>
    /// Information about a hidden row.
    /// </summary>
    public class HiddenRowsInfo
    {
        /// <summary>
        /// Name of the worksheet containing the hidden rows.
        /// </summary>
        [JsonProperty("worksheetName")]
        public string WorksheetName { get; set; }

        /// <summary>
        /// A1-style address of the hidden row range.
        /// </summary>
        [JsonProperty("address")]
        public string Address { get; set; }
    }

    /// <summary>
    /// Information about a hidden column.
    /// </summary>
    public class HiddenColumnsInfo
    {
        /// <summary>
        /// Name of the worksheet containing the hidden columns.
        /// </summary>
        [JsonProperty("worksheetName")]
        public string WorksheetName { get; set; }

        /// <summary>
        /// A1-style address of the hidden column range.
        /// </summary>
        [JsonProperty("address")]
        public string Address { get; set; }
    }

    /// <summary>
    /// Information about a cell with formatting that hides its text.
    /// </summary>
    public class FormattingHiddenCellInfo
    {
        /// <summary>
        /// Name of the worksheet containing the cell.
        /// </summary>
        [JsonProperty("worksheetName")]
        public string WorksheetName { get; set; }

        /// <summary>
        /// A1-style address of the cell.
        /// </summary>
        [JsonProperty("address")]
        public string Address { get; set; }

        /// <summary>
        /// Description of the formatting issue (e.g. "font color matches background fill").
        /// </summary>
        [JsonProperty("reason")]
        public string Reason { get; set; }

        /// <summary>
        /// The text content of the cell (from Range.Text).
        /// </summary>
        [JsonProperty("text")]
        public string Text { get; set; }

        /// <summary>
        /// The Value2 of the cell, or null when not applicable.
        /// </summary>
        [JsonProperty("value2", NullValueHandling = NullValueHandling.Ignore)]
        public object? Value2 { get; set; }
    }

    /// <summary>
    /// Result of get_hidden_content operation.
    /// </summary>
    public class GetHiddenContentResult
    {
        /// <summary>
        /// Indicates whether the operation was successful.
        /// </summary>
        [JsonProperty("success")]
        public bool Success { get; }

        /// <summary>
        /// Error message when unsuccessful.
        /// </summary>
        [JsonProperty("error", NullValueHandling = NullValueHandling.Ignore)]
        public string? Error { get; }

        /// <summary>
        /// Hidden rows found, or null when none or not requested.
        /// </summary>
        [JsonProperty("hiddenRows", NullValueHandling = NullValueHandling.Ignore)]
        public HiddenRowsInfo[]? HiddenRows { get; }

        /// <summary>
        /// Hidden columns found, or null when none or not requested.
        /// </summary>
        [JsonProperty("hiddenColumns", NullValueHandling = NullValueHandling.Ignore)]
        public HiddenColumnsInfo[]? HiddenColumns { get; }

        /// <summary>
        /// Cells with suspicious formatting, or null when none or not requested.
        /// </summary>
        [JsonProperty("formattingHiddenCells", NullValueHandling = NullValueHandling.Ignore)]
        public FormattingHiddenCellInfo[]? FormattingHiddenCells { get; }

        /// <summary>
        /// The constructor is private, so callers must use Succeeded or Failed, and success always
        /// matches the presence of an error.
        /// </summary>
        private GetHiddenContentResult(
            bool success,
            HiddenRowsInfo[]? hiddenRows,
            HiddenColumnsInfo[]? hiddenColumns,
            FormattingHiddenCellInfo[]? formattingHiddenCells,
            string? error)
        {
            Success = success;
            HiddenRows = hiddenRows;
            HiddenColumns = hiddenColumns;
            FormattingHiddenCells = formattingHiddenCells;
            Error = error;
        }

        /// <summary>
        /// Creates a successful result with the provided data.
        /// </summary>
        public static GetHiddenContentResult Succeeded(
            HiddenRowsInfo[]? hiddenRows,
            HiddenColumnsInfo[]? hiddenColumns,
            FormattingHiddenCellInfo[]? formattingHiddenCells)
        {
            // Each null array is left out of the JSON, so on success only the categories that were
            // found appear.
            return new GetHiddenContentResult(
                success: true,
                hiddenRows,
                hiddenColumns,
                formattingHiddenCells,
                error: null);
        }

        /// <summary>
        /// Creates a failed result with an error message.
        /// </summary>
        public static GetHiddenContentResult Failed(string error)
        {
            // A failure carries no hidden rows, columns or cells; only success and error are
            // serialized.
            return new GetHiddenContentResult(
                success: false,
                hiddenRows: null,
                hiddenColumns: null,
                formattingHiddenCells: null,
                error);
        }
    }
}
