using Newtonsoft.Json;
using Newtonsoft.Json.Converters;

namespace BelreVo.Utilities.Office.OiRemote.Excel.Models
{
    /// <summary>
    /// Options for the add_excel_chart operation.
    /// </summary>
    public partial class AddExcelChartOptions : ChartTargetOptions
    {
        /// <summary>
        /// The range address (e.g., "A1:D1" or "Sheet1!$A$1:$D$1").
        /// </summary>
        [JsonProperty("sourceRange")]
        public string SourceRange { get; set; }

        /// <summary>
        /// Type of chart to create, given as the enum member name.
        /// </summary>
        [JsonProperty("chartType")]
        [JsonConverter(typeof(StringEnumConverter))]
        public ExtendedXlChartType ChartType { get; set; }

        /// <summary>
        /// Position and size of the chart on the worksheet.
        /// </summary>
        [JsonProperty("position", NullValueHandling = NullValueHandling.Ignore)]
        public ShapePosition? Position { get; set; }

        /// <summary>
        /// Optional chart title.
        /// </summary>
        [JsonProperty("chartTitle", NullValueHandling = NullValueHandling.Ignore)]
        public string? ChartTitle { get; set; }

        /// <summary>
        /// Optional custom chart configuration to apply after creation.
        /// </summary>
        [JsonProperty("chartInfo", NullValueHandling = NullValueHandling.Ignore)]
        public ChartInfo? ChartInfo { get; set; }
    }
}
