using Newtonsoft.Json;

namespace BelreVo.Utilities.Office.OiRemote.Excel.Models
{
    /// <summary>
    /// Options for removeUnusedNamedRanges — scans workbook for named ranges not referenced by any formula
    /// and deletes them.
    /// </summary>
    public class RemoveUnusedNamedRangesOptions
    {
        /// <summary>
        /// Gets or sets the name of the workbook
        /// </summary>
        [JsonProperty("workbookName")]
        public string WorkbookName { get; set; }

        /// <summary>
        /// Gets or sets the list of name prefixes that should never be deleted.
        /// </summary>
        [JsonProperty("preservePrefixes")]
        public string[] PreservePrefixes { get; set; }
    }
}
