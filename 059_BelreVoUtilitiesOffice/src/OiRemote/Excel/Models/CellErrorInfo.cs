using Newtonsoft.Json;

namespace BelreVo.Utilities.Office.OiRemote.Excel.Models
{
    /// <summary>
    /// Information about a cell with formula errors.
    /// </summary>
    public class CellErrorInfo
    {
        /// <summary>
        /// Address of the cell with the error.
        /// </summary>
        [JsonProperty("address")]
        public string Address { get; set; }

        /// <summary>
        /// Error type.
        /// </summary>
        [JsonProperty("error")]
        public string Error { get; set; }

        /// <summary>
        /// Formula of the cell (null for non-Excel errors).
        /// </summary>
        [JsonProperty("formula", NullValueHandling = NullValueHandling.Ignore)]
        public string? Formula { get; set; }
    }
}
