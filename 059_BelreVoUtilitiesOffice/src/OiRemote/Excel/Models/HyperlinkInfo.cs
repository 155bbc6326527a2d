using Newtonsoft.Json;

namespace BelreVo.Utilities.Office.OiRemote.Excel.Models
{
    /// <summary>
    /// Information about a hyperlink found in a cell.
    /// </summary>
    public class HyperlinkInfo
    {
        /// <summary>
        /// The email address, URL, or other address that the hyperlink points to.
        /// </summary>
        [JsonProperty("address")]
        public string Address { get; set; }

        /// <summary>
        /// The text that is displayed for the hyperlink.
        /// </summary>
        [JsonProperty("displayText")]
        public string DisplayText { get; set; }

        /// <summary>
        /// The sheet name where the hyperlink is located.
        /// </summary>
        [JsonProperty("sheetName")]
        public string SheetName { get; set; }

        /// <summary>
        /// Initializes a new instance for deserialization.
        /// </summary>
        public HyperlinkInfo()
        {
        }

        /// <summary>
        /// Initializes a new instance of the HyperlinkInfo class.
        /// </summary>
        /// <param name="address"> The email address, URL, or other address that the hyperlink points to.</param>
        /// <param name="displayText">The text that is displayed for the hyperlink.</param>
        /// <param name="sheetName"> The sheet name where the hyperlink is located.</param>
        public HyperlinkInfo(string address, string displayText, string sheetName)
        {
            // The parameterless constructor lets deserialization fill these; this one sets all
            // three at once.
            Address = address;
            DisplayText = displayText;
            SheetName = sheetName;
        }
    }
}
