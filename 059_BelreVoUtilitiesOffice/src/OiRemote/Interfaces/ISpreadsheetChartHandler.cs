using BelreVo.Utilities.Office.OiRemote.Excel.Models;
using System.Collections.Generic;

namespace BelreVo.Utilities.Office.OiRemote.Interfaces
{
    /// <summary>
    /// This interface handles various actions and models required to work with charts
    /// and settings within an Excel/Spreadsheet workbook.
    /// </summary>
    public interface ISpreadsheetChartHandler
    {
        /// <summary>
        /// Returns a list of excel charts from the active, open Excel workbook.
        /// </summary>
        /// <param name="options">A set of <see cref="GetChartsOptions"/> that uses the chart name as a reference to which charts are returned or unable to be found.</param>
        /// <returns>A list of <see cref="IWorkbookObject"/> charts from the workbook.</returns>
        List<IWorkbookObject> GetCharts(GetChartsOptions options);

        /// <summary>
        /// Update the excel chart on the current Excel workbook.
        /// </summary>
        /// <param name="options">The options by which to update the excel chart.</param>
        /// <returns>A <see cref="ChartOperationResult"/> detailing the edits made for this call.</returns>
        ChartOperationResult UpdateExcelChart(UpdateExcelChartOptions options);

        /// <summary>
        /// Adds an excel chart to the active Excel workbook.
        /// </summary>
        /// <param name="options">The options by which to filter the chart by.</param>
        ChartInfo AddExcelChart(AddExcelChartOptions options);

        /// <summary>
        /// Adds a series to a chart.
        /// </summary>
        /// <param name="options">The necessary parameters for the add operation.</param>
        /// <returns>An <see cref="AddSeriesToChartResult"/> that contains details from the operation.</returns>
        AddSeriesToChartResult AddSeriesToChart(AddSeriesToChartOptions options);

        /// <summary>
        /// Updates Excel chart series accordingly.
        /// </summary>
        /// <param name="options">The options used to resolve the target FDS chart and its associated series.</param>
        /// <returns>A <see cref="ChartOperationResult"/> with the number of edits made to the chart.</returns>
        ChartOperationResult UpdateSeriesInChart(UpdateSeriesInChartOptions options);

        /// <summary>
        /// Remove series from an excel chart.
        /// </summary>
        /// <param name="options">The <see cref="RemoveSeriesFromChartOptions"/> used to resolve the target FDS chart.</param>
        /// <returns>A <see cref="ChartOperationResult"/> with the number of edits made to the chart.</returns>
        ChartOperationResult RemoveSeriesFromChart(RemoveSeriesFromChartOptions options);

        /// <summary>
        /// Resolve the target FDS chart from chart selection / chart name / active sheet.
        /// </summary>
        /// <param name="target">The options to use to resolve the chart.</param>
        /// <returns>The <see cref="Microsoft.Office.Interop.Excel.Chart"/>.</returns>
        object ResolveTargetFdsChart(ChartTargetOptions target);
    }
}
