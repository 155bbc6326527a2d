using Newtonsoft.Json;

namespace BelreVo.Utilities.Office.OiRemote.Excel.Models
{
    /// <summary>
    /// Model class of a workbook pivot value field for serializing and deserializing between WebKitBrowser
    /// </summary>
    public class PivotValueField
    {
        /// <summary>
        /// Gets or sets the value field name
        /// </summary>
        [JsonProperty("name")]
        public string Name { get; set; }

        /// <summary>
        /// Gets or sets the value field function
        /// </summary>
        [JsonProperty("function")]
        public string Function { get; set; }
    }
}
