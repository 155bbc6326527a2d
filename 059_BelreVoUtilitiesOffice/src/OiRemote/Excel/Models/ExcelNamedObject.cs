using Newtonsoft.Json;

namespace BelreVo.Utilities.Office.OiRemote.Excel.Models
{
    /// <summary>
    /// Excel named object from xlWkb.Names enumeration
    /// </summary>
    public class ExcelNamedObject
    {
        /// <summary>
        /// Gets or sets the name of the Excel named range
        /// </summary>
        [JsonProperty("name")]
        public string Name { get; set; }

        /// <summary>
        /// Gets or sets the definition of the name
        /// Range or Formula
        /// </summary>
        [JsonProperty("refersTo")]
        public string RefersTo { get; set; }

        /// <summary>
        /// Gets or sets if the Range name is visible
        /// </summary>
        [JsonProperty("isVisible")]
        public bool IsVisible { get; set; }

        /// <summary>
        /// Gets or sets the scope of the Range name
        /// </summary>
        [JsonProperty("scope")]
        public int Scope { get; set; }

        /// <summary>
        /// Gets or sets if the range is referenced by a print area solution
        /// </summary>
        [JsonProperty("isReferred")]
        public bool? IsReferred { get; set; }
    }
}
