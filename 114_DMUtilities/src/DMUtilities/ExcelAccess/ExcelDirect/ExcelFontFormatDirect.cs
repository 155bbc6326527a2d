/*
 * Adapts an Excel interop Font to IExcelFontFormat by passing every property straight through to
 * the COM object, with no caching, so each get or set is a live call into Excel.
 */
namespace DMUtilities.ExcelAccess.ExcelDirect
{
    public class ExcelFontFormatDirect: Base.IExcelFontFormat
    {
        private readonly Microsoft.Office.Interop.Excel.Font _font;

        public ExcelFontFormatDirect(Microsoft.Office.Interop.Excel.Font font)
        {
            _font = font;
        }

        public string Name
        {
            get => (string)_font.Name;
            set => _font.Name = value;
        }

        public double? Color
        {
            // The getters unbox the COM result into the nullable type: a null result becomes null,
            // while a boxed value of a different type throws InvalidCastException.
            get => (double?)_font.Color;
            set => _font.Color = value;
        }

        public double? Size
        {
            get => (double?)_font.Size;
            set => _font.Size = value;
        }

        public int? ColorIndex
        {
            get => (int?)_font.ColorIndex;
            set => _font.ColorIndex = value;
        }

        public int? Underline
        {
            get => (int?)_font.Underline;
            set => _font.Underline = value;
        }

        /// <summary>
        /// Kept as object, so whatever Excel returns or accepts for the style passes through
        /// uncast.
        /// </summary>
        public object FontStyle
        {
            get => _font.FontStyle;
            set => _font.FontStyle = value;
        }

        public bool? Subscript
        {
            get => (bool?)_font.Subscript;
            set => _font.Subscript = value;
        }

        public bool? Superscript
        {
            get => (bool?)_font.Superscript;
            set => _font.Superscript = value;
        }

        public bool? Strikethrough
        {
            get => (bool?)_font.Strikethrough;
            set => _font.Strikethrough = value;
        }
    }
}
