/*
 * Captures an Excel range, either a single cell or a block of cells, as formatting and content
 * values that can be written to and rebuilt from a positional variant array. Nested parts such as
 * font, interior, borders, characters, cells and formulas are their own array-serializable
 * objects, parsed from sub-arrays in SetPropertyValue. Text, Value, Characters, Formula and
 * FormulaR1C1 are allowed only on a single cell, as IsCell decides from Cells. Every property
 * setter calls AccessChecker.CheckWritableAccess; the copy constructors write fields directly and
 * copy only addresses and, from a live Range, the row and column counts.
 */
using System;
using System.Linq;
using BelreVo.Interop.DMNative;
using DMUtilities.ExcelAccess.Base;
using DMUtilities.ExcelAccess.ExcelDirect;
using Microsoft.Office.Interop.Excel;

namespace DMUtilities.ExcelAccess.ExcelCpp
{
    public class ExcelRangeFormatCpp : ArraySerializableBase, IExcelRangeFormat
    {
        /// <summary>
        /// Lists the member cells of the range. For a single cell it may be null or may hold this
        /// range itself (see OnDeserializingFinishing), and IsCell treats either case as one cell.
        /// </summary>
        private IExcelCellsFormat _cells;
        private string _text;
        private object _value;
        SerializableRangeFormula _formula;
        SerializableRangeFormula _formulaR1C1;
        string _prefixCharacter;
        private string _address;
        private IExcelFontFormat _font;
        private IExcelInteriorColorFormat _interior;
        private int _column;
        private int _row;
        string _numberFormat;
        private bool? _shrinkToFit;
        private bool? _wrapText;
        /// <summary>
        /// Stored independently of _formula and _formulaR1C1; nothing here derives it from them.
        /// </summary>
        bool _hasFormula;
        object _horizontalAlignment;
        object _verticalAlignment;
        object _orientation;
        object _indentLevel;
        private bool? _hidden;
        private IExcelCharactersFormat _characters;
        private IExcelBordersFormat _borders;
        /// <summary>
        /// A new range counts as one row by one column and as valid, so a range whose counts were
        /// never deserialized still passes the 1x1 check in OnDeserializingFinishing.
        /// </summary>
        private int _columnCount = 1;
        private int _rowCount = 1;
        private bool _isValid = true;

        [ ArraySerializeIndex((int)ExcelRangeFormatArrayIndex.Font) ]
        public IExcelFontFormat Font
        {
            get { return _font; }
            set 
            {
                AccessChecker.CheckWritableAccess();
                _font = value;
            }
        }

        [ ArraySerializeIndex((int)ExcelRangeFormatArrayIndex.IsValid) ]
        public bool IsValid
        {
            // Defaults to true and changes only through assignment or deserialization; no member
            // of this class reads it apart from serialization.
            get { return _isValid; }
            set
            {
                AccessChecker.CheckWritableAccess();
                _isValid = value;
            }
        }

        [ ArraySerializeIndex((int)ExcelRangeFormatArrayIndex.Text) ]
        public string Text
        {
            get
            {
                // Throws on a multi-cell range, since a block of cells has no single text; the
                // same guard protects Value, Characters, Formula and FormulaR1C1 on both get and
                // set.
                AssertIsCell();
                return _text;
            }
            set
            {
                AccessChecker.CheckWritableAccess();
                AssertIsCell();
                _text = value; 
            }
        }

        [ ArraySerializeIndex((int)ExcelRangeFormatArrayIndex.Value) ]
        public object Value
        {
            get
            {
                AssertIsCell();
                return _value;
            }
            set
            {
                AccessChecker.CheckWritableAccess();
                AssertIsCell();
                _value = value; 
            }
        }

        [ ArraySerializeIndex((int)ExcelRangeFormatArrayIndex.Address) ]
        public string Address
        {
            get { return _address; }
            set
            {
                AccessChecker.CheckWritableAccess();
                _address = value;
            }
        }

        [ ArraySerializeIndex((int)ExcelRangeFormatArrayIndex.Characters) ]
        public IExcelCharactersFormat Characters
        {
            get
            {
                AssertIsCell();
                return _characters;
            }
            set
            {
                AccessChecker.CheckWritableAccess();
                AssertIsCell();
                _characters = value;
            }
        }

        [ ArraySerializeIndex((int)ExcelRangeFormatArrayIndex.Borders) ]
        public IExcelBordersFormat Borders
        {
            get { return _borders; }
            set
            {
                AccessChecker.CheckWritableAccess();
                _borders = value;
            }
        }

        [ ArraySerializeIndex((int)ExcelRangeFormatArrayIndex.Interior) ]
        public IExcelInteriorColorFormat Interior
        {
            get { return _interior; }
            set
            {
                AccessChecker.CheckWritableAccess();
                _interior = value;
            }
        }

        [ ArraySerializeIndex((int)ExcelRangeFormatArrayIndex.Row) ]
        public int Row
        {
            get { return _row; }
            set
            {
                AccessChecker.CheckWritableAccess();
                _row = value;
            }
        }

        [ ArraySerializeIndex((int)ExcelRangeFormatArrayIndex.Column) ]
        public int Column
        {
            get { return _column; }
            set
            {
                AccessChecker.CheckWritableAccess();
                _column = value;
            }
        }

        [ ArraySerializeIndex((int)ExcelRangeFormatArrayIndex.RowCount) ]
        public int RowCount
        {
            get { return _rowCount; }
            set
            {
                AccessChecker.CheckWritableAccess();
                _rowCount = value;
            }
        }

        [ ArraySerializeIndex((int)ExcelRangeFormatArrayIndex.ColumnCount) ]
        public int ColumnCount
        {
            get { return _columnCount; }
            set
            {
                AccessChecker.CheckWritableAccess();
                _columnCount = value;
            }
        }

        [ ArraySerializeIndex((int)ExcelRangeFormatArrayIndex.Cells) ]
        public IExcelCellsFormat Cells
        {
            get { return _cells; }
            set 
            {
                AccessChecker.CheckWritableAccess();
                _cells = value; 
            }
        }

        [ ArraySerializeIndex((int)ExcelRangeFormatArrayIndex.ShrinkToFit) ]
        public bool? ShrinkToFit
        {
            get { return _shrinkToFit; }
            set
            {
                AccessChecker.CheckWritableAccess();
                _shrinkToFit = value;
            }
        }

        [ ArraySerializeIndex((int)ExcelRangeFormatArrayIndex.WrapText) ]
        public bool? WrapText
        {
            get { return _wrapText; }
            set
            {
                AccessChecker.CheckWritableAccess();
                _wrapText = value;
            }
        }

        [ ArraySerializeIndex((int)ExcelRangeFormatArrayIndex.HorizontalAlignment) ]
        public object HorizontalAlignment
        {
            get { return _horizontalAlignment; }
            set
            {
                AccessChecker.CheckWritableAccess();
                _horizontalAlignment = value;
            }
        }

        [ ArraySerializeIndex((int)ExcelRangeFormatArrayIndex.VerticalAlignment) ]
        public object VerticalAlignment
        {
            get { return _verticalAlignment; }
            set
            {
                AccessChecker.CheckWritableAccess();
                _verticalAlignment = value;
            }
        }

        [ ArraySerializeIndex((int)ExcelRangeFormatArrayIndex.Orientation) ]
        public object Orientation
        {
            get { return _orientation; }
            set
            {
                AccessChecker.CheckWritableAccess();
                _orientation = value;
            }
        }

        [ ArraySerializeIndex((int)ExcelRangeFormatArrayIndex.IndentLevel) ]
        public object IndentLevel
        {
            get { return _indentLevel; }
            set
            {
                AccessChecker.CheckWritableAccess();
                _indentLevel = value;
            }
        }

        [ ArraySerializeIndex((int)ExcelRangeFormatArrayIndex.NumberFormat) ]
        public string NumberFormat
        {
            get { return _numberFormat; }
            set
            {
                AccessChecker.CheckWritableAccess();
                _numberFormat = value;
            }
        }

        [ ArraySerializeIndex((int)ExcelRangeFormatArrayIndex.Formula) ]
        public SerializableRangeFormula Formula
        {
            get
            {
                AssertIsCell();
                return _formula;
            }
            // The setter is private: outside code sets formulas only through
            // SetFormulaAndFormulaR1C1WithPrefix, and deserialization sets them through
            // SetPropertyValue.
            private set { 
                AccessChecker.CheckWritableAccess();
                AssertIsCell();
                _formula = value; 
            }
        }
        [ ArraySerializeIndex((int)ExcelRangeFormatArrayIndex.FormulaR1C1) ]
        public SerializableRangeFormula FormulaR1C1
        {
            get
            {
                AssertIsCell();
                return _formulaR1C1;
            }
            private set { 
                AccessChecker.CheckWritableAccess();
                AssertIsCell();
                _formulaR1C1 = value; 
            }
        }

        [ ArraySerializeIndex((int)ExcelRangeFormatArrayIndex.HasFormula) ]
        public bool HasFormula
        {
            get { return _hasFormula; }
            set
            {
                AccessChecker.CheckWritableAccess();
                _hasFormula = value;
            }
        }

        [ ArraySerializeIndex((int)ExcelRangeFormatArrayIndex.PrefixCharacter) ]
        public string PrefixCharacter
        {
            get { return _prefixCharacter; }
            set
            {
                AccessChecker.CheckWritableAccess();
                _prefixCharacter = value;
            }
        }

        [ ArraySerializeIndex((int)ExcelRangeFormatArrayIndex.Hidden) ]
        public bool? Hidden
        {
            get { return _hidden; }
            set
            {
                AccessChecker.CheckWritableAccess();
                _hidden = value;
            }
        }

        public IExcelRangeFormat this[int cellNum]
        {
            get
            {
                // Delegates to the Cells collection, so numbering follows that collection; the
                // copy constructor fills it from 1 upward.
                return Cells[cellNum];
            }
        }

        public IExcelRangeFormat this[int rowNum, int columnNum]
        {
            get
            {
                // Converts a 1-based row and column into a 1-based, row-major cell number using
                // ColumnCount. With ColumnCount 3, row 2 column 1 gives (2 - 1) * 3 + 1 = 4, and
                // row 1 column 3 gives 3. ColumnCount must match the layout in which Cells was
                // filled.
                return this[((rowNum - 1) * ColumnCount) + columnNum];
            }
        }

		public ExcelRangeFormatCpp(bool shouldFillPropertiesWithDummyObjects = false)
		{
			// Goes through the Cells setter, so construction already calls
			// AccessChecker.CheckWritableAccess. Without the flag, only an empty cell collection
			// is created and every other nested part stays null.
			Cells = new ExcelCellsFormatCpp();
		    if (!shouldFillPropertiesWithDummyObjects) return;
            
            // With the flag, Borders, Font, Interior and Characters receive new empty objects so
            // those members are non-null; the counts are set to 1, which matches the field
            // defaults.
            Borders = new ExcelBordersFormatCpp(true);
            Font = new ExcelFontFormatCpp();
			Interior = new ExcelInteriorColorFormatCpp();
			Characters = new ExcelCharactersFormatCpp();
			RowCount = 1;
			ColumnCount = 1;
        }

        /// <summary>
        /// The cast makes overload resolution choose the IExcelRangeFormat constructor, which
        /// copies addresses from an ExcelRangeFormatDirect wrapper around the live range. The row
        /// and column counts are then taken from the Range itself and written to the fields, so no
        /// access check runs for them.
        /// </summary>
        public ExcelRangeFormatCpp(Range originalRange) : this((IExcelRangeFormat) new ExcelRangeFormatDirect(originalRange, false))
        {
            _rowCount = originalRange.Rows.Count;
            _columnCount = originalRange.Columns.Count;
        }

		public ExcelRangeFormatCpp(IExcelRangeFormat originalRange)
		{
			// Writes fields directly, so it bypasses the setters and their access check, and it
			// does not chain to the other constructors. The collection is sized from
			// originalRange.Cells.Count; only the range address and each cell's address are
			// copied, and every other property keeps its default.
			_cells = new ExcelCellsFormatCpp(originalRange.Cells.Count, true);
			_address = originalRange.Address;

			// Cell numbers start at 1, matching the two-argument indexer. A slot that is not an
			// ExcelRangeFormatCpp, or a null source cell, is skipped, but the counter still
			// advances so positions stay aligned.
			var i = 1;
			foreach (IExcelRangeFormat cell in originalRange.Cells)
			{
				var range = _cells[i] as ExcelRangeFormatCpp;
				if(range != null && cell != null)
				{
					range.Address = cell.Address;
				}
				i++;
			}            
		}

        /// <summary>
        /// Content properties are written as null on a multi-cell range, because their getters
        /// would throw there. Cells is written as null on a single cell, whose collection may hold
        /// this very range and would otherwise nest the range inside itself. An index outside the
        /// enum throws NotImplementedException naming that index.
        /// </summary>
        protected override object GetPropertyValue(int index)
        {
            switch((ExcelRangeFormatArrayIndex)ParseEnumIndex<ExcelRangeFormatArrayIndex>(index))
            {
                case ExcelRangeFormatArrayIndex.Font:
                    return Font;
                case ExcelRangeFormatArrayIndex.IsValid:
                    return IsValid;
                case ExcelRangeFormatArrayIndex.Text:
                    return IsCell() ? Text : null;
                case ExcelRangeFormatArrayIndex.Value:
                    return IsCell() ? Value : null;
                case ExcelRangeFormatArrayIndex.Address:
                    return Address;
                case ExcelRangeFormatArrayIndex.Characters:
                    return IsCell() ? Characters : null;
                case ExcelRangeFormatArrayIndex.Borders:
                    return Borders;
                case ExcelRangeFormatArrayIndex.Interior:
                    return Interior;
                case ExcelRangeFormatArrayIndex.Row:
                    return Row;
                case ExcelRangeFormatArrayIndex.Column:
                    return Column;
                case ExcelRangeFormatArrayIndex.RowCount:
                    return RowCount;
                case ExcelRangeFormatArrayIndex.ColumnCount:
                    return ColumnCount;
                case ExcelRangeFormatArrayIndex.Cells:
                    return IsCell() ? null : Cells;
                case ExcelRangeFormatArrayIndex.ShrinkToFit:
                    return ShrinkToFit;
                case ExcelRangeFormatArrayIndex.WrapText:
                    return WrapText;
                case ExcelRangeFormatArrayIndex.HorizontalAlignment:
                    return HorizontalAlignment;
                case ExcelRangeFormatArrayIndex.VerticalAlignment:
                    return VerticalAlignment;
                case ExcelRangeFormatArrayIndex.Orientation:
                    return Orientation;
                case ExcelRangeFormatArrayIndex.IndentLevel:
                    return IndentLevel;
                case ExcelRangeFormatArrayIndex.NumberFormat:
                    return NumberFormat;
                case ExcelRangeFormatArrayIndex.Formula:
                    return IsCell() ? Formula : null;
                case ExcelRangeFormatArrayIndex.FormulaR1C1:
                    return IsCell() ? FormulaR1C1 : null;
                case ExcelRangeFormatArrayIndex.HasFormula:
                    return HasFormula;
                case ExcelRangeFormatArrayIndex.PrefixCharacter:
                    return PrefixCharacter;
                case ExcelRangeFormatArrayIndex.Hidden:
                    return Hidden;
                default:
                    throw new NotImplementedException(string.Format("No implementation available for index == {0}", (ExcelRangeFormatArrayIndex)ParseEnumIndex<ExcelRangeFormatArrayIndex>(index)));
            }
        }


        /// <summary>
        /// Nested parts are rebuilt from sub-arrays by each type's Parse; for font and interior,
        /// Parse returns null when the element is not an array that FromVariantArray accepts,
        /// leaving that part null. Scalar int and bool slots are unboxed, so a null element or
        /// another boxed type makes the cast throw. Assigning Text, Value, Characters, Formula or
        /// FormulaR1C1 runs AssertIsCell against Cells as it stands at that moment, so those
        /// assignments succeed only while Cells has at most one entry.
        /// </summary>
        protected override void SetPropertyValue(int index, object value)
        {
            switch ((ExcelRangeFormatArrayIndex)ParseEnumIndex<ExcelRangeFormatArrayIndex>(index))
            {
                case ExcelRangeFormatArrayIndex.Font:
                    Font = ExcelFontFormatCpp.Parse(value);
                    break;
                case ExcelRangeFormatArrayIndex.IsValid:
                    IsValid = (bool)value;
                    break;
                case ExcelRangeFormatArrayIndex.Text:
                    Text = (string)value;
                    break;
                case ExcelRangeFormatArrayIndex.Value:
                    Value = value;
                    break;
                case ExcelRangeFormatArrayIndex.Address:
                    Address = (string)value;
                    break;
                case ExcelRangeFormatArrayIndex.Characters:
                    Characters = ExcelCharactersFormatCpp.Parse(value);
                    break;
                case ExcelRangeFormatArrayIndex.Borders:
                    Borders = ExcelBordersFormatCpp.Parse(value);
                    break;
                case ExcelRangeFormatArrayIndex.Interior:
                    Interior = ExcelInteriorColorFormatCpp.Parse(value);
                    break;
                case ExcelRangeFormatArrayIndex.Row:
                    Row = (int)value;
                    break;
                case ExcelRangeFormatArrayIndex.Column:
                    Column = (int)value;
                    break;
                case ExcelRangeFormatArrayIndex.RowCount:
                    RowCount = (int)value;
                    break;
                case ExcelRangeFormatArrayIndex.ColumnCount:
                    ColumnCount = (int)value;
                    break;
                case ExcelRangeFormatArrayIndex.Cells:
                    Cells = ExcelCellsFormatCpp.Parse(value);
                    break;
                case ExcelRangeFormatArrayIndex.ShrinkToFit:
                    ShrinkToFit = (bool)value;
                    break;
                case ExcelRangeFormatArrayIndex.WrapText:
                    WrapText = (bool)value;
                    break;
                case ExcelRangeFormatArrayIndex.HorizontalAlignment:
                    HorizontalAlignment = value;
                    break;
                case ExcelRangeFormatArrayIndex.VerticalAlignment:
                    VerticalAlignment = value;
                    break;
                case ExcelRangeFormatArrayIndex.Orientation:
                    Orientation = value;
                    break;
                case ExcelRangeFormatArrayIndex.IndentLevel:
                    IndentLevel = value;
                    break;
                case ExcelRangeFormatArrayIndex.NumberFormat:
                    NumberFormat = (string)value;
                    break;
                case ExcelRangeFormatArrayIndex.Formula:
                    Formula = SerializableRangeFormula.Parse(value);
                    break;
                case ExcelRangeFormatArrayIndex.FormulaR1C1:
                    FormulaR1C1 = SerializableRangeFormula.Parse(value);
                    break;
                case ExcelRangeFormatArrayIndex.HasFormula:
                    HasFormula = (bool)value;
                    break;
                case ExcelRangeFormatArrayIndex.PrefixCharacter:
                    PrefixCharacter = (string)value;
                    break;
                case ExcelRangeFormatArrayIndex.Hidden:
                    Hidden = (bool)value;
                    break;
                default:
                    throw new NotImplementedException(string.Format("No implementation available for index == {0}", (ExcelRangeFormatArrayIndex)ParseEnumIndex<ExcelRangeFormatArrayIndex>(index)));
            }
        }

        /// <summary>
        /// Parse object to ExcelRangeFormatCpp.
        /// </summary>
        /// <param name="source">Source array.</param>
        /// <returns>Returns null if parsing failed. Otherwise parsed ExcelRangeFormatCpp is returned.</returns>
        public static ExcelRangeFormatCpp Parse(object source)
        {
            // Starts from an instance that has an empty Cells collection and no nested parts;
            // returns null when FromVariantArray fails.
            ExcelRangeFormatCpp result = new ExcelRangeFormatCpp(false);
            return result.FromVariantArray(source as Array) ? result : null;
        }


        /// <summary>
        /// Runs after the slots are applied. A 1x1 range whose Cells slot left Cells null (a single
        /// cell writes null there) gets a new collection to which the range itself is added, so
        /// Cells is non-null while IsCell still holds.
        /// </summary>
        protected override void OnDeserializingFinishing()
        {
            base.OnDeserializingFinishing();
            
            if(ColumnCount == 1 && RowCount == 1 && Cells == null)
            {
                Cells = new ExcelCellsFormatCpp();
                ((ExcelCellsFormatCpp)Cells).Add(this);
            }
        }

        private void AssertIsCell()
        {
            if (!IsCell())
                throw new InvalidOperationException("This operation can not be performed on a multi-cell range.");
        }

        /// <summary>
        /// A range is a single cell when it has no Cells collection or that collection has at most
        /// one entry, so a collection whose Count is 0 also counts as a cell.
        /// </summary>
        private bool IsCell()
        {
            return (Cells == null) || Cells.Count <= 1;
        }

		/// <summary>
		/// PrefixCharacter is assigned first and has no cell guard, so on a multi-cell range it has
		/// already changed by the time the Formula setter throws. Formula and FormulaR1C1 are
		/// stored as given and are not checked against each other.
		/// </summary>
		public void SetFormulaAndFormulaR1C1WithPrefix(SerializableRangeFormula formula, SerializableRangeFormula formulaR1C1, string prefixCharacter)
		{
			PrefixCharacter = prefixCharacter;
			Formula = formula;
			FormulaR1C1 = formulaR1C1;
		}
    }
}
