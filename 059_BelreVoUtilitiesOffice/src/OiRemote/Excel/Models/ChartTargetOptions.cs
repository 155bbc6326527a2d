using Newtonsoft.Json;

namespace BelreVo.Utilities.Office.OiRemote.Excel.Models
{
    /// <summary>
    /// Target selector for locating a chart.
    /// </summary>
    public class ChartTargetOptions
    {
        /// <summary>
        /// The workbook containing the chart.
        /// </summary>
        [JsonProperty("workbookName")]
        public string WorkbookName { get; set; }

        /// <summary>
        /// Sheet reference (by index, name, or codeName).
        /// </summary>
        [JsonProperty("sheetRef")]
        public SheetRef? SheetRef { get; set; }

        /// <summary>
        /// One-based index of the chart within the sheet.
        /// </summary>
        [JsonProperty("chartIndex")]
        public int? ChartIndex { get; set; }
    }
}
