/*
 * Mirrors Excel font settings with CLR types: nullable numbers and flags, a string name, and
 * FontStyle left as an untyped object.
 */
using Microsoft.Office.Interop.Excel;

namespace DMUtilities.ExcelAccess.Base
{
  public interface IExcelFontFormat
  {
    string Name { get; set; }
    double? Color { get; set; }
    double? Size { get; set; }
    int? ColorIndex { get; set; }
    object FontStyle { get; set; }
    bool? Subscript { get; set; }
    bool? Superscript { get; set; }
    bool? Strikethrough { get; set; }
    int? Underline { get; set; }
  }
}
