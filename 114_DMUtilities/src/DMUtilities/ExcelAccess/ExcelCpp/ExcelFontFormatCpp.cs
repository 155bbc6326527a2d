/*
 * Holds a font description (superscript, style, name, size, underline, subscript, color, color
 * index, strikethrough) that moves to and from a positional variant array through the
 * ArraySerializableBase hooks. The enum fixes each property's slot, and the ArraySerializeIndex
 * attributes and both switch statements use the same numbers. Parse builds an instance from an
 * array. SetPropertyValue assigns each element through the public setters, so every write passes
 * AccessChecker.CheckWritableAccess, while GetPropertyValue reads the backing fields.
 * AssertAreEqual compares two fonts property by property.
 */
using System;
using EvtaTra.Utilities.ExtensionMethods;
using DMUtilities.ExcelAccess.Base;

namespace DMUtilities.ExcelAccess.ExcelCpp
{
    public class ExcelFontFormatCpp : ArraySerializableBase, IExcelFontFormat
    {
        /// <summary>
        /// Each value is the element position of that property in the variant array; for example,
        /// element 3 is read into Size. Renumbering changes how existing arrays are read, because
        /// the attributes and both switches depend on these numbers.
        /// </summary>
        public enum ExcelFontFormatArrayIndex
        {
            Superscript = 0,
            FontStyle = 1,
            Name = 2,
            Size = 3,
            Underline = 4,
            Subscript = 5,
            Color = 6,
            ColorIndex = 7,
            Strikethrough = 8
        }

        /// <summary>
        /// The value-type fields are nullable so that "not set" can be told apart from a real value
        /// such as false or 0; for FontStyle and Name, null plays the same role.
        /// </summary>
        private double? _color;
        private double? _size;
        private string _name;
        private int? _colorIndex;
        private object _fontStyle;
        private bool? _subscript;
        private bool? _superscript;
        private bool? _strikethrough;
        private int? _underline;
        
        [ ArraySerializeIndex((int)ExcelFontFormatArrayIndex.Superscript) ]
        public bool? Superscript
        {
            get
            {
                // Unlike FontStyle and Name, the nullable getters throw instead of returning null
                // when nothing was assigned, so a value must be set or deserialized before it is
                // read.
                if(!_superscript.HasValue) throw new InvalidOperationException("Superscript is not set.");
                return _superscript;
            }
            set 
            {
                AccessChecker.CheckWritableAccess();
                _superscript = value;
            }
        }

        [ ArraySerializeIndex((int)ExcelFontFormatArrayIndex.FontStyle) ]
        public object FontStyle
        {
            get { return _fontStyle; }
            set 
            {
                AccessChecker.CheckWritableAccess();
                _fontStyle = value;
            }
        }

        [ ArraySerializeIndex((int)ExcelFontFormatArrayIndex.Name) ]
        public string Name 
        {
            get { return _name; }
            set 
            {
                AccessChecker.CheckWritableAccess();
                _name = value;
            }
        }

        [ ArraySerializeIndex((int)ExcelFontFormatArrayIndex.Size) ]
        public double? Size 
        {
            get
            {
                if(!_size.HasValue) throw new InvalidOperationException("Size is not set");
                return _size;
            }                
            set
            {
                AccessChecker.CheckWritableAccess();
                _size = value;
            }
                
        }

        [ ArraySerializeIndex((int)ExcelFontFormatArrayIndex.Underline) ]
        public int? Underline
        {
            get
            {
                if(!_underline.HasValue) throw new InvalidOperationException("Underline style is not set.");
                return _underline;
            }
            set
            {
                AccessChecker.CheckWritableAccess();
                _underline = value;
            }
        }

        [ ArraySerializeIndex((int)ExcelFontFormatArrayIndex.Subscript) ]
        public bool? Subscript
        {
            get
            {
                if(!_subscript.HasValue) throw new InvalidOperationException("Subscript is not set.");
                return _subscript;
            }
            set
            {
                AccessChecker.CheckWritableAccess();
                _subscript = value;
            }
        }

        [ ArraySerializeIndex((int)ExcelFontFormatArrayIndex.Color) ]
        public double? Color 
        {
            get
            {
                if(!_color.HasValue) throw new InvalidOperationException("Color is not set");
                return _color;
            }
            set
            {
                AccessChecker.CheckWritableAccess();
                _color = value;
            }
        }

        [ ArraySerializeIndex((int)ExcelFontFormatArrayIndex.ColorIndex) ]
        public int? ColorIndex 
        {
            get
            {
                if(!_colorIndex.HasValue) throw new InvalidOperationException("ColorIndex is not set");
                return _colorIndex;
            }
            set
            {
                AccessChecker.CheckWritableAccess();
                _colorIndex = value;
            }
        }

        [ ArraySerializeIndex((int)ExcelFontFormatArrayIndex.Strikethrough) ]
        public bool? Strikethrough
        {
            get
            {
                if(!_strikethrough.HasValue) throw new InvalidOperationException("Strikethrough is not set.");
                return _strikethrough;                
            }
            set
            {
                AccessChecker.CheckWritableAccess();
                _strikethrough = value;
            }
        }

        public static ExcelFontFormatCpp Parse(object source)
        {
            ExcelFontFormatCpp result = new ExcelFontFormatCpp();
            // source as Array yields null for anything that is not an array; the new instance is
            // returned only when FromVariantArray reports success, otherwise the caller gets null.
            return result.FromVariantArray(source as Array) ? result : null;
        }

        /// <summary>
        /// Reads the backing fields rather than the properties, so an unset value comes back as
        /// null instead of making the property getter throw.
        /// </summary>
        protected override object GetPropertyValue(int index)
        {
            switch (ParseEnumIndex<ExcelFontFormatArrayIndex>(index))
            {
	            case ExcelFontFormatArrayIndex.Superscript:
	                return _superscript;
                case ExcelFontFormatArrayIndex.FontStyle:
                    return _fontStyle;
	            case ExcelFontFormatArrayIndex.Name:
	                return _name;
	            case ExcelFontFormatArrayIndex.Size:
	                return _size;
	            case ExcelFontFormatArrayIndex.Underline:
	                return _underline;
	            case ExcelFontFormatArrayIndex.Subscript:
	                return _subscript;
	            case ExcelFontFormatArrayIndex.Color:
	                return _color;
                case ExcelFontFormatArrayIndex.ColorIndex:
                    return _colorIndex;
	            case ExcelFontFormatArrayIndex.Strikethrough:
	                return _strikethrough;
                    // An index that is not a member of the enum yields null.
                    default:
	                return null;
            }
        }

        /// <summary>
        /// Each element is unboxed into the property's type: a bool slot must hold a boxed bool,
        /// Size and Color a boxed double, and Underline and ColorIndex a boxed int. A null element,
        /// or a value boxed as another numeric type, makes the cast throw. FontStyle is stored as
        /// given, and an index outside the enum is ignored.
        /// </summary>
        protected override void SetPropertyValue(int index, object value)
        {
            switch (ParseEnumIndex<ExcelFontFormatArrayIndex>(index))
            {
                case ExcelFontFormatArrayIndex.Superscript:
                    Superscript = (bool) value;
	                break;
                case ExcelFontFormatArrayIndex.FontStyle:
                    FontStyle = value;
                    break;
                case ExcelFontFormatArrayIndex.Name:
                    Name = (string) value;
                    break;
                case ExcelFontFormatArrayIndex.Size:
                    Size = (double) value;
                    break;
                case ExcelFontFormatArrayIndex.Underline:
                    Underline = (int) value;
                    break;
                case ExcelFontFormatArrayIndex.Subscript:
                    Subscript = (bool) value;
                    break;
                case ExcelFontFormatArrayIndex.Color:
                    Color = (double) value;
                    break;
                case ExcelFontFormatArrayIndex.ColorIndex:
                    ColorIndex = (int) value;
                    break;
                case ExcelFontFormatArrayIndex.Strikethrough:
                    Strikethrough = (bool) value;
                    break;
                default:
                    break;
            }
        }
    
        /// <summary>
        /// Two null arguments count as equal and return at once; otherwise both must be non-null,
        /// because their properties are read. When an argument is an ExcelFontFormatCpp, an unset
        /// value in any nullable property other than FontStyle and Name makes its getter throw
        /// before any comparison takes place.
        /// </summary>
        public static void AssertAreEqual(IExcelFontFormat a, IExcelFontFormat b)
        {
            if (a == null && b == null)
            {
                return;
            }
            a.Superscript.AssertNullableEqual(b.Superscript);
            a.FontStyle.AssertNullableEqual(b.FontStyle);
            a.Color.AssertNullableEqual(b.Color);
            a.ColorIndex.AssertNullableEqual(b.ColorIndex);
            a.Name.AssertNullableEqual(b.Name);
            a.Size.AssertNullableEqual(b.Size);
            a.Strikethrough.AssertNullableEqual(b.Strikethrough);
            a.Subscript.AssertNullableEqual(b.Subscript);
            a.Underline.AssertNullableEqual(b.Underline);
        }
    }
}
