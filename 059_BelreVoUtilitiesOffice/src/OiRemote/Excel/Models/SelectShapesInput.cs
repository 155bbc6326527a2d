using System.Collections.Generic;

using Newtonsoft.Json;

namespace BelreVo.Utilities.Office.OiRemote.Excel.Models
{
    /// <summary>
    /// Input options to select shapes in Excel.
    /// </summary>
    public class SelectShapesInput
    {
        /// <summary>
        /// List of Ids of the shapes to select.
        /// </summary>
        [JsonProperty("shapeIds", Required = Required.Always)]
        public List<long> ShapeIds { get; set; }

        /// <summary>
        /// Optional worksheet name to select from (defaults to active worksheet).
        /// </summary>
        [JsonProperty("sheetName", NullValueHandling = NullValueHandling.Ignore)]
        public string? SheetName { get; set; }

        /// <summary>
        /// Optional workbook name to select from (defaults to active workbook).
        /// </summary>
        [JsonProperty("workbookName", NullValueHandling = NullValueHandling.Ignore)]
        public string? WorkbookName { get; set; }
    }
}
