using Newtonsoft.Json;

namespace BelreVo.Utilities.Office.OiRemote.Excel.Models
{
    /// <summary>
    /// Options for search operations.
    /// </summary>
    public class SearchOptions
    {
        /// <summary>
        /// Name of the workbook to search (optional, defaults to active workbook).
        /// </summary>
        public string? WorkbookName { get; set; }

        /// <summary>
        /// Optional specific worksheet to search within.
        /// </summary>
        public string? Worksheet { get; set; }

        /// <summary>
        /// Optional offset for pagination (0-based).
        /// </summary>
        public int? Offset { get; set; }

        /// <summary>
        /// Optional limit for the number of results returned.
        /// </summary>
        public int? Limit { get; set; }

        /// <summary>
        /// Whether the search should be case sensitive (optional, defaults to false).
        /// </summary>
        public bool? MatchCase { get; set; }

        /// <summary>
        /// Whether the search should match entire cell contents (optional, defaults to false).
        /// </summary>
        public bool? MatchEntireCellContents { get; set; }
    }
}
