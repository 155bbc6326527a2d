/*
 * Adapts an Excel interop Interior to IExcelInteriorColorFormat, forwarding the fill color and
 * color index to the COM object on every access.
 */
namespace DMUtilities.ExcelAccess.ExcelDirect
{
    public class ExcelInteriorColorFormatDirect : Base.IExcelInteriorColorFormat
    {
        private readonly Microsoft.Office.Interop.Excel.Interior _interior;
        public ExcelInteriorColorFormatDirect(Microsoft.Office.Interop.Excel.Interior interior)
        {
            _interior = interior;
        }

        public double? Color
        {
            // Unboxed as a nullable double, so this getter yields null for mixed values.
            get => (double?)_interior.Color;
            set => _interior.Color = value;
        }

        /// <summary>
        /// Unboxed like Color: a null result gives null, and a boxed non-int throws.
        /// </summary>
        public int? ColorIndex
        {
            get => (int?)_interior.ColorIndex;
            set => _interior.ColorIndex = value;
        }
    }
}
