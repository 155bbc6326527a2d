/*
 * Exposes one border's line style, weight, colour and palette index as untyped settable values.
 */
using Microsoft.Office.Interop.Excel;

namespace DMUtilities.ExcelAccess.Base
{
  public interface IExcelBorderFormat
  {
    object LineStyle { get; set; }
    object Weight { get; set; }
    object Color { get; set; }
    object ColorIndex { get; set; }
  }
}
