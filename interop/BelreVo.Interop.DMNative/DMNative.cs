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
        Formula2R1C1,
        // The names 099's AutoColor gives them: the formula it reads of a cell in dynamic-array
        // Excel (fpForASMT) is Formula2, in older Excel (fpNone) the plain Formula, both in A1 form,
        // as its rules read them ("]" only in a link to another workbook); the R1C1 array of a range
        // (formulaR1C1FromArray) is Formula2R1C1.
        fpForASMT = Formula2,
        formulaR1C1FromArray = Formula2R1C1,
        fpNone = Formula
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
        Rows = RowCount,
        // The names 099's undo filter gives the same slots: a formula's Formula2 form and its
        // dynamic array travel in its R1C1 formula (SerializableRangeFormula names the property).
        idxR1C1Formula = FormulaR1C1,
        idxR1C1Formula2 = FormulaR1C1,
        idxR1C1DynamicArrayBaseCell = FormulaR1C1,
        idxDynamicArray = FormulaR1C1,
        idxMultiCellDynamicArray = FormulaR1C1,
        idxNumberFormats = NumberFormat,
        idxFontColors = Font,
        idxFontName = Font,
        idxHorizAlign = HorizontalAlignment,
        idxVertAlign = VerticalAlignment,
        idxOrientation = Orientation,
        idxIndents = IndentLevel,
        idxShrinkToFit = ShrinkToFit,
        idxWrapText = WrapText,
        idxCellColors = Interior,
        idxPerimeter = Borders
    }

    /// <summary>
    /// The per-cell property a range's property array carries (099's ExcelRangeFormatHelper: 1 no
    /// value, 2 has a formula, 3 font colour; the AutoColor flags the native side keeps).
    /// </summary>
    public enum ExcelPropertyArrayOperation
    {
        colorFont = 3,
        ExcelPropertyFontColor = colorFont,
        globalAutoColorProtect = 4,
        globalAutoColorProtectInput = 5,
        globalAutoColorLinkedInputs = 6
    }
}
