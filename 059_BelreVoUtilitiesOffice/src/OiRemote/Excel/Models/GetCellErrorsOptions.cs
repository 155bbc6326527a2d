using System.Collections.Generic;

using Newtonsoft.Json;

namespace BelreVo.Utilities.Office.OiRemote.Excel.Models
{
    /// <summary>
    /// Options for get cell errors operation.
    /// </summary>
    public class GetCellErrorsOptions
    {
        /// <summary>
        /// Name of the workbook to analyze (optional, defaults to active workbook).
        /// </summary>
        public string? WorkbookName { get; set; }

        /// <summary>
        /// Additional formula errors to include (optional parameter).
        /// </summary>
        public List<string>? OtherErrors { get; set; }
    }

    /// <summary>
    /// Result for get cell errors operation.
    /// </summary>
    public class GetCellErrorsResult
    {
        /// <summary>
        /// Indicates whether the operation was successful.
        /// </summary>
        [JsonProperty("success")]
        public bool Success { get; }

        /// <summary>
        /// Results when successful.
        /// </summary>
        [JsonProperty("results", NullValueHandling = NullValueHandling.Ignore)]
        public List<WorksheetCellErrors>? Results { get; }

        /// <summary>
        /// Error message when unsuccessful.
        /// </summary>
        [JsonProperty("error", NullValueHandling = NullValueHandling.Ignore)]
        public string? Error { get; }

        /// <summary>
        /// Creates a new result.
        /// </summary>
        public GetCellErrorsResult(bool isSuccess, List<WorksheetCellErrors>? results = null, string? error = null)
        {
            // Success and Error are set only here and have no setters, so the result cannot change
            // after it is built.
            Success = isSuccess;
            // A null list is left out of the JSON entirely, so a failed result carries no results
            // key.
            Results = results;
            Error = error;
        }
    }
}
