/*
 * Holds a cell interior's color and color index and moves them to and from a two-element variant
 * array, with ColorIndex at position 0 and Color at 1. Parse fills a new instance through
 * SetPropertyValue, whose assignments go through setters guarded by
 * AccessChecker.CheckWritableAccess, and GetPropertyValue reads them back through the getters.
 */
using System;
using EvtaTra.Utilities.ExtensionMethods;
using DMUtilities.ExcelAccess.Base;

namespace DMUtilities.ExcelAccess.ExcelCpp
{
    public class ExcelInteriorColorFormatCpp : ArraySerializableBase, IExcelInteriorColorFormat
    {
        public enum ExcelInteriorColorFormatArrayIndex
        {
            ColorIndex = 0,
            Color = 1
        }

        private double? _color;
        private int? _colorIndex;
        
        [ ArraySerializeIndex((int)ExcelInteriorColorFormatArrayIndex.ColorIndex) ]
        public int? ColorIndex
        {
            // Unlike the font getters, these return null when unset instead of throwing, which is
            // why GetPropertyValue can safely read through the properties.
            get { return _colorIndex; }
            set
            {
                AccessChecker.CheckWritableAccess();
                _colorIndex = value;
            }
        }

        [ ArraySerializeIndex((int)ExcelInteriorColorFormatArrayIndex.Color) ]
        public double? Color
        {
            get { return _color; }
            set
            {
                AccessChecker.CheckWritableAccess();
                _color = value;
            }
        }

        public static ExcelInteriorColorFormatCpp Parse(object source)
        {
            ExcelInteriorColorFormatCpp result = new ExcelInteriorColorFormatCpp();
            return result.FromVariantArray(source as Array) ? result : null;
        }

        protected override object GetPropertyValue(int index)
        {
            switch (ParseEnumIndex<ExcelInteriorColorFormatArrayIndex>(index))
            {
                case ExcelInteriorColorFormatArrayIndex.ColorIndex:
                    return ColorIndex;
                case ExcelInteriorColorFormatArrayIndex.Color:
                    return Color;
                default:
                    return null;
            }
        }

        /// <summary>
        /// ColorIndex needs a boxed int and Color a boxed double; a null element or another boxed
        /// type makes the unboxing cast throw. Indexes outside the enum are ignored.
        /// </summary>
        protected override void SetPropertyValue(int index, object value)
        {
            switch (ParseEnumIndex<ExcelInteriorColorFormatArrayIndex>(index))
            {
                case ExcelInteriorColorFormatArrayIndex.ColorIndex:
                    ColorIndex = (int) value;
	                break;
                case ExcelInteriorColorFormatArrayIndex.Color:
                    Color = (double) value;
                    break;
                default:
                    break;
            }
        }

        public static void AssertAreEqual(IExcelInteriorColorFormat a, IExcelInteriorColorFormat b)
        {
            // Two nulls count as equal; otherwise both arguments must be non-null, since their
            // properties are read. Color is checked before ColorIndex.
            if (a == null && b == null)
            {
                return;
            }
            a.Color.AssertNullableEqual(b.Color);
            a.ColorIndex.AssertNullableEqual(b.ColorIndex);
        }
    }
}
