using System;

namespace DMUtilities.Models
{
  /// <summary>
  /// Enum for aligning items within Excel.
  /// Different for V10 vs V12.  For V10 this enum is part of ExcelObject, but
  /// this enum and ExcelObject were converted to serialized object structures
  /// for V12 and higher, which are compatible with Microsoft.Office.Interop.Excel.
  /// </summary>
  public enum AlignInto
  {
    /// <summary>
    /// Code that stores or compares these values depends on their implicit order, Row = 0 and
    /// Column = 1, so that order must be kept.
    /// </summary>
    Row,
    Column
  }
}
