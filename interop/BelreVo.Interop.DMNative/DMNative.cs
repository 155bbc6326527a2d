// Interop assembly of the program's native DM part, written from its callers
// (059 RangeFormula, 114 ExcelAccess): the layouts of the variant arrays that carry a range's
// formula and format between the native side and .NET.
namespace BelreVo.Interop.DMNative
{
    /// <summary>
    /// The Range property a formula is read from and written back to.
    /// </summary>
    public enum FormulaProperty
    {
        Formula,
        FormulaR1C1,
        Formula2,
        Formula2R1C1
    }

    /// <summary>
    /// Slots of a serialized range formula: the formula, then the property it belongs to.
    /// </summary>
    public enum RangeFormulaPropertyPositions
    {
        Value,
        Property
    }

    /// <summary>
    /// Slots of a serialized range format, 25 in all. Name is the slot of the range's address
    /// and Rows the slot of its row count.
    /// </summary>
    public enum ExcelRangeFormatArrayIndex
    {
        Font,
        IsValid,
        Text,
        Value,
        Address,
        Characters,
        Borders,
        Interior,
        Row,
        Column,
        RowCount,
        ColumnCount,
        Cells,
        ShrinkToFit,
        WrapText,
        HorizontalAlignment,
        VerticalAlignment,
        Orientation,
        IndentLevel,
        NumberFormat,
        Formula,
        FormulaR1C1,
        HasFormula,
        PrefixCharacter,
        Hidden,
        Name = Address,
        Rows = RowCount
    }
}
