/*
 * Wraps an Excel interop Range behind IExcelRangeFormat, forwarding values, formulas, layout and
 * formatting to the live COM range. Formula reads choose between the Formula/FormulaR1C1 and
 * Formula2/Formula2R1C1 properties according to a flag fixed at construction. Font, interior,
 * borders, characters and cells, and single cells taken through the indexers, come back as new
 * wrapper objects around the matching COM sub-objects, built on each access. Writes of values and
 * formulas are skipped when the range belongs to an array formula.
 */
using System;
using BelreVo.Utilities.Office.Excel;
using Microsoft.Office.Interop.Excel;
using FormulaProperty = BelreVo.Interop.DMNative.FormulaProperty;
// ReSharper disable AssignNullToNotNullAttribute
// ReSharper disable PossibleNullReferenceException
// ReSharper disable ConditionIsAlwaysTrueOrFalse

namespace DMUtilities.ExcelAccess.ExcelDirect
{
    public class ExcelRangeFormatDirect : Base.IExcelRangeFormat
    {
        private readonly Microsoft.Office.Interop.Excel.Range _range;
        private bool _isValid;
        /// <summary>
        /// Chooses the Formula2 family for reads; set only in the constructors.
        /// </summary>
        private readonly bool _useFormula2Properties;

        public ExcelRangeFormatDirect(Microsoft.Office.Interop.Excel.Range range, bool useFormula2Properties = false)
        {
            _range = range;
            _useFormula2Properties = useFormula2Properties;
        }

        public ExcelRangeFormatDirect(Microsoft.Office.Interop.Excel.Application excelApp, string address, bool useFormula2Properties = false)
        {
            // The address is resolved through the given application's Range property at
            // construction.
            _range = excelApp.Range[address];
            _useFormula2Properties = useFormula2Properties;
        }

        public string Text => (string)_range.Text;

        public object Value
        {
            get => _range.Value;
            set
            {
                // Writes are dropped silently on ranges that are part of an array, so callers get
                // no error when nothing is written.
                if (!(bool)_range.HasArray) _range.Value = value;
            }
        }

        public SerializableRangeFormula Formula
        {
            get
            {
                if (!_useFormula2Properties) return new SerializableRangeFormula(_range.RetrieveRangeFormula(FormulaProperty.Formula));
                else return new SerializableRangeFormula(_range.RetrieveRangeFormula(FormulaProperty.Formula2));
            }
        }

        public SerializableRangeFormula FormulaR1C1
        {
            get
            {
                if (!_useFormula2Properties) return new SerializableRangeFormula(_range.RetrieveRangeFormula(FormulaProperty.FormulaR1C1));
                else return new SerializableRangeFormula(_range.RetrieveRangeFormula(FormulaProperty.Formula2R1C1));
            }
        }

        public string PrefixCharacter => _range.PrefixCharacter.ToString();

        public string Address => _range.get_Address();

        public int Column => _range.Column;

        public int Row => _range.Row;

        public int ColumnCount => _range.Columns.Count;

        public int RowCount => _range.Rows.Count;

        public string NumberFormat
        {
            get => _range.NumberFormat.ToString();
            set => _range.NumberFormat = value;
        }

        public bool? ShrinkToFit
        {
            get => (bool?)_range.ShrinkToFit;
            set => _range.ShrinkToFit = value;
        }

        public bool? WrapText
        {
            get => (bool?)_range.WrapText;
            set => _range.WrapText = value;
        }

        public bool HasFormula => (bool)_range.HasFormula;

        /// <summary>
        /// Looks the range up by its full address in the currently active Excel application instead
        /// of querying the wrapped range directly.
        /// </summary>
        public bool? Hidden => ExcelApplication.GetActiveApplication().IsRangeHidden(_range.SafeGetFullAddress());

        public object HorizontalAlignment
        {
            get => _range.HorizontalAlignment;
            set => _range.HorizontalAlignment = value;
        }

        public object VerticalAlignment
        {
            get => _range.VerticalAlignment;
            set => _range.VerticalAlignment = value;
        }

        public object Orientation
        {
            get => _range.Orientation;
            set => _range.Orientation = value;
        }

        public object IndentLevel
        {
            get => _range.IndentLevel;
            set => _range.IndentLevel = value;
        }

        public Base.IExcelFontFormat Font => new ExcelFontFormatDirect(_range.Font);

        public Base.IExcelInteriorColorFormat Interior => new ExcelInteriorColorFormatDirect(_range.Interior);

        /// <summary>
        /// Child wrappers use the constructor default, so their formula reads use Formula and
        /// FormulaR1C1 whatever this wrapper's flag is.
        /// </summary>
        public Base.IExcelRangeFormat this[int index] => new ExcelRangeFormatDirect(_range.Cells[index] as Range);

        public Base.IExcelRangeFormat this[int rowIndex, int columnIndex] => new ExcelRangeFormatDirect(_range.Cells[rowIndex, columnIndex] as Range);

        public Base.IExcelCellsFormat Cells => new ExcelCellsFormatDirect(_range.Cells);

        /// <summary>
        /// Nothing in this class sets or reads the flag; callers manage it.
        /// </summary>
        public bool IsValid { get => _isValid; set => _isValid = value; }

        public Microsoft.Office.Interop.Excel.Range OriginalRange
        {
            get => _range;
            // Assignments are ignored; the wrapped range is fixed at construction.
            set { }
        }

        /// <summary>
        /// Passing Type.Missing for both start and length selects the whole text of the cell.
        /// </summary>
        public Base.IExcelCharactersFormat Characters => new ExcelCharactersFormatDirect((Characters)_range.Characters[Type.Missing, Type.Missing]);

        public Base.IExcelBordersFormat Borders => new ExcelBordersFormatDirect(_range.Borders);

        public void SetFormulaAndFormulaR1C1WithPrefix(SerializableRangeFormula formula, SerializableRangeFormula formulaR1C1, string prefixCharacter)
        {
            if (!(bool)_range.HasArray)
            {
                // The prefix character is put in front of each formula's string form and the
                // result is cast to RangeFormula; the A1 form is assigned first and the R1C1 form
                // second, both to the same range.
                _range.AssignRangeFormula((RangeFormula)(prefixCharacter + formula));
                _range.AssignRangeFormula((RangeFormula)(prefixCharacter + formulaR1C1));
            }
        }
    }
}
