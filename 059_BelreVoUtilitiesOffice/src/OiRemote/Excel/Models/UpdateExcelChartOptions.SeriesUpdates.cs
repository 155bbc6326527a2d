using System.Collections.Generic;

namespace BelreVo.Utilities.Office.OiRemote.Excel.Models
{
    /// <summary>
    /// The options for updating excel charts in the active Excel workbook.
    /// </summary>
    public partial class UpdateExcelChartOptions
    {
        /// <summary>
        /// (OPTIONAL) An enumerable of the names of charts that this action should be targeted against.
        /// Not case sensitive. Pass in null to update every chart in workbook.
        /// </summary>
        public IEnumerable<string> Charts { get; set; }

        /// <summary>
        /// (OPTIONAL) An enumerable of the series that should be updated in every chart.
        /// Not case sensitive. Pass in null to update every series in the active chart.
        /// </summary>
        public IEnumerable<ChartSeriesInfo> SeriesUpdates { get; set; }
    }
}
