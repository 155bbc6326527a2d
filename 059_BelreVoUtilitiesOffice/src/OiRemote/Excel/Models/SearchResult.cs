using Newtonsoft.Json;

namespace BelreVo.Utilities.Office.OiRemote.Excel.Models
{
    /// <summary>
    /// Result of a search operation.
    /// </summary>
    public class SearchResult
    {
        /// <summary>
        /// Whether the search operation was successful.
        /// </summary>
        [JsonProperty("success")]
        public bool Success { get; }

        /// <summary>
        /// Error message if the operation failed.
        /// </summary>
        [JsonProperty("error", NullValueHandling = NullValueHandling.Ignore)]
        public string? Error { get; }

        /// <summary>
        /// Array of cell matches found by the search.
        /// </summary>
        [JsonProperty("result", NullValueHandling = NullValueHandling.Ignore)]
        public SearchCellMatch[]? Result { get; }

        /// <summary>
        /// Total number of matches found (before pagination).
        /// </summary>
        [JsonProperty("totalMatchCount")]
        public int TotalMatchCount { get; }

        /// <summary>
        /// Creates a successful search result.
        /// </summary>
        /// <param name="matches">The matches found.</param>
        /// <param name="totalMatchCount">The total number of matches found.</param>
        public SearchResult(SearchCellMatch[] matches, int totalMatchCount)
        {
            // TotalMatchCount counts all matches before paging, so it can exceed the length of
            // matches, e.g. 120 total with 20 returned.
            Success = true;
            Error = null;
            Result = matches;
            TotalMatchCount = totalMatchCount;
        }

        /// <summary>
        /// Creates a failed search result with an error message.
        /// </summary>
        /// <param name="error">The error message.</param>
        public SearchResult(string error)
        {
            // A failed search reports zero matches and no result array; totalMatchCount is still
            // serialized because it has no ignore rule.
            Success = false;
            Error = error;
            Result = null;
            TotalMatchCount = 0;
        }
    }
}
