/*
 * Holds a cell fill's RGB colour and palette index, both nullable.
 */
namespace DMUtilities.ExcelAccess.Base
{
  public interface IExcelInteriorColorFormat
  {
    double? Color { get; set; }
    int? ColorIndex { get; set; }
  }
}
