/*
 * Adapts a RangeFormula to ArraySerializableBase so that its value and formula property can be
 * written to a variant array and read back from one. The ArraySerializeIndex attributes and both
 * switch methods map the same positions to the same two properties. Every property access goes
 * through to the wrapped RangeFormula, and the implicit conversions let the wrapper stand in where
 * a string or a RangeFormula is expected.
 */
using System;
using DMUtilities.ExcelAccess.Base;
using BelreVo.Interop.DMNative;
using BelreVo.Utilities.Office.Excel;

namespace DMUtilities.ExcelAccess
{
    public class SerializableRangeFormula : ArraySerializableBase
    {
        private readonly RangeFormula _rangeFormula;

        [ArraySerializeIndex((int)RangeFormulaPropertyPositions.Value)]
        public object Value
        {
            get => _rangeFormula.Value;
            set => _rangeFormula.Value = value;
        }

        [ArraySerializeIndex((int)RangeFormulaPropertyPositions.Property)]
        public FormulaProperty Property
        {
            get => _rangeFormula.Property;
            set => _rangeFormula.Property = value;
        }

        public SerializableRangeFormula()
        {
            _rangeFormula = new RangeFormula();
        }

        public SerializableRangeFormula(RangeFormula rangeFormula)
        {
            _rangeFormula = rangeFormula;
        }

        public SerializableRangeFormula(object formulaValue, FormulaProperty formulaProperty)
        {
            _rangeFormula = new RangeFormula(formulaValue, formulaProperty);
        }

        public static SerializableRangeFormula operator +(string lhs, SerializableRangeFormula rhs)
        {
            return new SerializableRangeFormula(lhs + rhs._rangeFormula);
        }

        public static implicit operator string(SerializableRangeFormula formula)
        {
            // A null formula throws NullReferenceException here instead of converting to null.
            return formula.ToString();
        }

        public static implicit operator RangeFormula(SerializableRangeFormula formula)
        {
            return formula._rangeFormula;
        }

        public override string ToString()
        {
           return _rangeFormula.ToString();
        }

        public static SerializableRangeFormula Parse(object source)
        {
            // Parsing starts from a default RangeFormula that FromVariantArray fills in. A source
            // that isn't an Array is passed on as null, and a false result returns null.
            var outObject = new SerializableRangeFormula();
            if (!outObject.FromVariantArray(source as Array)) {
                return null;
            }

            return outObject;
        }

        protected override object GetPropertyValue(int index)
        {
            // An index that matches neither case returns null.
            switch (ParseEnumIndex<RangeFormulaPropertyPositions>(index)) {
                case RangeFormulaPropertyPositions.Value:
                    return Value;
                case RangeFormulaPropertyPositions.Property:
                    return Property;
            }

            return null;
        }

        protected override void SetPropertyValue(int index, object value)
        {
            switch (ParseEnumIndex<RangeFormulaPropertyPositions>(index)) {
                case RangeFormulaPropertyPositions.Value:
                    Value = value;
                    break;
                case RangeFormulaPropertyPositions.Property:
                    // Unboxing needs a boxed FormulaProperty or a value of its exact underlying
                    // type, and any other type throws InvalidCastException.
                    Property = (FormulaProperty)value;
                    break;
            }
        }
    }
}
