using Newtonsoft.Json;

namespace BelreVo.Utilities.Office.OiRemote.Excel.Models
{
    /// <summary>
    /// Class that wraps the parameters sent to OiRemote assistance for
    /// the remove matching hyperlinks procedure. 
    /// </summary>
    public class RemoveMatchingHyperlinksOptions
    {
        /// <summary>
        /// Name of the workbook.
        /// </summary>
        [JsonProperty("workbookName")]
        public string WorkbookName { get; set; }

        /// <summary>
        /// Substrings to match hyperlinks to.
        /// When a substring is contained in a hyperlink address, the hyperlink gets removed.
        /// </summary>
        [JsonProperty("substrings")]
        public string[] Substrings { get; set; }

        /// <summary>
        /// Names of the worksheets where the substrings will be matched.
        /// </summary>
        [JsonProperty("worksheetNames")]
        public string[] WorksheetNames { get; set; }
    }
}
