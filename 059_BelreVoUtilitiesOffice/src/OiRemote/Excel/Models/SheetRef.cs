using Newtonsoft.Json;

namespace BelreVo.Utilities.Office.OiRemote.Excel.Models
{
    /// <summary>
    /// A class to hold the sheet information for the select worksheet operation.
    /// </summary>
    public class SheetRef
    {
        /// <summary>
        /// Index of the sheet
        /// </summary>
        [JsonProperty("index")]
        public int? Index { get; set; }

        /// <summary>
        /// Name of the sheet.
        /// </summary>
        [JsonProperty("name")]
        public string? Name { get; set; }

        /// <summary>
        /// The code name of the sheet.
        /// </summary>
        [JsonProperty("codeName")]
        public string? CodeName { get; set; }
    }
}
