using System.Xml.Serialization;

namespace DMUtilities.ExcelAccess.Base
{
  /// <summary>
  /// This is a serializable snapshot of an Excel range's formatting and contents.
  /// </summary>
  public interface IExcelRangeFormat 
  {
    string Text { get; }
    object Value { get; set; }
    SerializableRangeFormula Formula { get; }
    SerializableRangeFormula FormulaR1C1 { get; }
    string PrefixCharacter { get; }
    /// <summary>
    /// The two formulas and the prefix are set in one call so they cannot drift out of step.
    /// </summary>
    void SetFormulaAndFormulaR1C1WithPrefix(SerializableRangeFormula formula,
      SerializableRangeFormula formulaR1C1, string prefixCharacter);
    string Address { get; }
    int Column { get; }
    int Row { get; }
    int ColumnCount { get; }
    int RowCount { get; }
    string NumberFormat { get; set; }
    bool? ShrinkToFit { get; set; }
    bool? WrapText { get; set; }

    /// <summary>
    /// Callers can check HasFormula before deciding whether Formula or Value holds the cell
    /// content.
    /// </summary>
    bool HasFormula { get; }

    /// <summary>
    /// This is nullable because a multi-row range can mix hidden and visible rows.
    /// </summary>
    bool? Hidden { get; }
    /// <summary>
    /// The alignment, orientation and indent members are objects so that Excel enum values and
    /// mixed results pass through as they are.
    /// </summary>
    object HorizontalAlignment { get; set; }
    object VerticalAlignment { get; set; }
    object Orientation { get; set; }
    object IndentLevel { get; set; }

    IExcelFontFormat Font { get; }
    IExcelInteriorColorFormat Interior { get; }

    IExcelBordersFormat Borders { get; }
    /// <summary>
    /// If we are getting information from an IExcelRange object in Serialized format, we
    /// need a signal to know whether the data was valid or not.  In situations where we are
    /// querying cells or ranges that do not exist, we may receive an IExcelRange
    /// object that will need to have its values set to null.  The check for null values will
    /// be based on this property value.
    /// </summary>
    bool IsValid { get; set; }
    /// <summary>
    /// Cells, together with the two indexers, gives access to the individual cells of the range.
    /// </summary>
    IExcelCellsFormat Cells { get; }

    IExcelRangeFormat this[int cellNum] { get; }
    /// <summary>
    /// The row and column arguments are taken relative to this range.
    /// </summary>
    IExcelRangeFormat this[int rowNum, int columnNum] { get; }

    IExcelCharactersFormat Characters { get; }
  }
}
