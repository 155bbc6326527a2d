using System.Collections.Generic;

using Newtonsoft.Json;

namespace BelreVo.Utilities.Office.OiRemote.Excel.Models
{
    /// <summary>
    /// Result of the get filter operation.
    /// </summary>
    public class GetFilterResult
    {
        /// <summary>
        /// Indicates whether the operation was successful.
        /// </summary>
        [JsonProperty("success")]
        public bool Success { get; }

        /// <summary>
        /// Error message if the operation failed.
        /// </summary>
        [JsonProperty("error", NullValueHandling = NullValueHandling.Ignore)]
        public string? Error { get; }

        /// <summary>
        /// Indicates whether the sheet has an AutoFilter applied.
        /// </summary>
        [JsonProperty("hasAutoFilter")]
        public bool HasAutoFilter { get; }

        /// <summary>
        /// The address range that contains the filtered data (e.g., "A1:Z50").
        /// Only present if HasAutoFilter is true.
        /// </summary>
        [JsonProperty("filterRange", NullValueHandling = NullValueHandling.Ignore)]
        public string? FilterRange { get; }

        /// <summary>
        /// The total number of columns that are currently being filtered.
        /// Only present if HasAutoFilter is true.
        /// </summary>
        [JsonProperty("filteredColumnCount", NullValueHandling = NullValueHandling.Ignore)]
        public int? FilteredColumnCount { get; }

        /// <summary>
        /// Details about each column that is being filtered.
        /// Only present if HasAutoFilter is true and there are filtered columns.
        /// </summary>
        [JsonProperty("columns", NullValueHandling = NullValueHandling.Ignore)]
        public List<ColumnFilterInfo>? Columns { get; }

        /// <summary>
        /// Initializes a new instance for successful results.
        /// </summary>
        /// <param name="hasAutoFilter">Whether the sheet has AutoFilter applied.</param>
        /// <param name="filterRange">The address range containing filtered data.</param>
        /// <param name="filteredColumnCount">Total number of columns being filtered.</param>
        /// <param name="columns">Details about each filtered column.</param>
        public GetFilterResult(bool hasAutoFilter, string? filterRange = null, int? filteredColumnCount = null, List<ColumnFilterInfo>? columns = null)
        {
            // This overload always means success, even when hasAutoFilter is false.
            Success = true;
            HasAutoFilter = hasAutoFilter;
            // When there is no AutoFilter the range, count and columns stay null and are left out
            // of the JSON.
            FilterRange = filterRange;
            FilteredColumnCount = filteredColumnCount;
            Columns = columns;
        }

        /// <summary>
        /// Initializes a new instance for error results.
        /// </summary>
        /// <param name="error">The error message.</param>
        public GetFilterResult(string error)
        {
            // An error result always reports hasAutoFilter as false, since that key has no ignore
            // rule and is always written.
            Success = false;
            Error = error;
            HasAutoFilter = false;
        }
    }
}
