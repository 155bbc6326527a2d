using System.Collections.Generic;

using Newtonsoft.Json;

namespace BelreVo.Utilities.Office.OiRemote.Excel.Models
{
    /// <summary>
    /// Represents a single cell that matches the search criteria.
    /// </summary>
    public class SearchCellMatch
    {
        /// <summary>
        /// The address of the cell (e.g., "A1", "B5").
        /// </summary>
        [JsonProperty("cellAddress")]
        public string CellAddress { get; set; }

        /// <summary>
        /// The name of the worksheet containing this cell.
        /// </summary>
        [JsonProperty("worksheetName")]
        public string WorksheetName { get; set; }

        /// <summary>
        /// The value of the cell.
        /// </summary>
        [JsonProperty("value", NullValueHandling = NullValueHandling.Ignore)]
        public object? Value { get; set; }

        /// <summary>
        /// The formula in the cell, if it contains a formula.
        /// Will be null if the cell contains no formula.
        /// </summary>
        [JsonProperty("formula", NullValueHandling = NullValueHandling.Ignore)]
        public string? Formula { get; set; }

        /// <summary>
        /// The text content of the cell.
        /// </summary>
        [JsonProperty("text", NullValueHandling = NullValueHandling.Ignore)]
        public string? Text { get; set; }

        /// <summary>
        /// The comment/note attached to the cell, if any.
        /// </summary>
        [JsonProperty("comment", NullValueHandling = NullValueHandling.Ignore)]
        public string? Comment { get; set; }

        /// <summary>
        /// Hyperlinks found within the cell, if any.
        /// </summary>
        [JsonProperty("hyperlinks", NullValueHandling = NullValueHandling.Ignore)]
        public List<HyperlinkInfo>? Hyperlinks { get; set; }

        /// <summary>
        /// Initializes a new instance of the SearchCellMatch class.
        /// </summary>
        public SearchCellMatch()
        { }

        /// <summary>
        /// Initializes a new instance of the SearchCellMatch class.
        /// </summary>
        /// <param name="cellAddress">The address of the cell.</param>
        /// <param name="worksheetName">The name of the worksheet.</param>
        public SearchCellMatch(string cellAddress, string worksheetName)
        {
            // Only the address and sheet are set here; value, formula, text, comment and
            // hyperlinks stay null and are left out of the JSON until filled.
            CellAddress = cellAddress;
            WorksheetName = worksheetName;
        }
    }
}
