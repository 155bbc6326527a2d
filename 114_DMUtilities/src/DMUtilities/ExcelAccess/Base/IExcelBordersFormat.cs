/*
 * Groups border settings for a range as nullable values, and reaches single borders by
 * XlBordersIndex.
 */
using Microsoft.Office.Interop.Excel;

namespace DMUtilities.ExcelAccess.Base
{
  public interface IExcelBordersFormat
  {
    int? ColorIndex { get; set; }
    int? LineStyle { get; set; }
    int? Weight { get; set; }
    double? Color { get; set; }
    IExcelBorderFormat this[XlBordersIndex index] { get; }
  }
}
