/*
 * Exports an Excel chart as an image byte array in a given extension.
 */
using ExcelChart = Microsoft.Office.Interop.Excel.Chart;

namespace BelreVo.Utilities.Office.Excel.Interfaces
{
    public interface IExcelChartExporter
    {
        byte[] ExportChartImageAsBytes(ExcelChart chart, string extension);
    }
}
