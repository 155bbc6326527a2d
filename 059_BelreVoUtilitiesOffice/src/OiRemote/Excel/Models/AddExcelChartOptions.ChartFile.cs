using BelreVo.Utilities.Office.OiRemote.Charting;

namespace BelreVo.Utilities.Office.OiRemote.Excel.Models
{
    /// <summary>
    /// The options for adding an excel chart file to the active Excel workbook.
    /// </summary>
    public partial class AddExcelChartOptions
    {
        /// <summary>
        /// The path to the chart .xls or .xlsx file that will be used to build the new Excel chart.
        /// Must be provided when <see cref="ChartJson"/> is null.
        /// </summary>
        public string ChartFilePath { get; set; }

        /// <summary>
        /// Json that represents an FDS chart. This json will be used to create FDS Excel chart from scratch.
        /// Must be provided when <see cref="ChartFilePath"/> is null.
        /// </summary>
        public string ChartJson { get; set; }

        /// <summary>
        /// (OPTIONAL) The name of the worksheet that the chart will be created at.
        /// Defaults to the worksheet named Charts or the currently active worksheet if Charts does not exist.
        /// </summary>
        public string TargetSheetName { get; set; }

        /// <summary>
        /// (OPTIONAL) The starting cell address for the new chart.
        /// Defaults to A1.
        /// </summary>
        public string TargetAddress { get; set; }

        /// <summary>
        /// (OPTIONAL) The <see cref="ChartDetailLevel"/> to use when returning the details of the createdo chart.
        /// Defaults to <see cref="ChartDetailLevel.Summary"/>
        /// </summary>
        public ChartDetailLevel DetailLevel { get; set; } = ChartDetailLevel.Summary;
    }
}
