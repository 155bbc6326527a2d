using Newtonsoft.Json;

namespace BelreVo.Utilities.Office.OiRemote.Excel.Models
{
    /// <summary>
    /// This is a class to hold the shape information for the select shape operation.
    /// </summary>
    public class ShapeRef
    {
        /// <summary>
        /// Id of the shape to select.
        /// </summary>
        [JsonProperty("id", NullValueHandling = NullValueHandling.Ignore)]
        public long Id { get; set; }

        /// <summary>
        /// Name of the worksheet that the range belongs to.
        /// </summary>
        [JsonProperty("sheetName", NullValueHandling = NullValueHandling.Ignore)]
        public string? SheetName { get; set; }

        /// <summary>
        /// Name of the workbook that the range belongs to.
        /// </summary>
        [JsonProperty("workbookName", NullValueHandling = NullValueHandling.Ignore)]
        public string? WorkbookName { get; set; }

        /// <summary>
        /// Constructor for the ShapeRef class.
        /// </summary>
        /// <param name="id">The id of the shape.</param>
        /// <param name="sheetName">Name of the worksheet that the range belongs to.</param>
        /// <param name="workbookName">Name of the workbook that the range belongs to.</param>
        public ShapeRef(long id, string? sheetName = null, string? workbookName = null)
        {
            // Id is a long that cannot be null, so it is always written despite its ignore rule;
            // an id of 0 is still sent.
            Id = id;
            // Sheet and workbook names default to null and are then left out of the JSON.
            SheetName = sheetName;
            WorkbookName = workbookName;
        }
    }
}
