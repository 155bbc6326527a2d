/*
 * Wraps one Excel interop Border so that its line style, weight, color and color index can be read
 * and written through IExcelBorderFormat, with each value passed straight through as an untyped
 * object.
 */
using DMUtilities.ExcelAccess.Base;

namespace DMUtilities.ExcelAccess.ExcelDirect
{
    public class ExcelBorderFormatDirect : IExcelBorderFormat
    {
        private readonly Microsoft.Office.Interop.Excel.Border _border;

        public ExcelBorderFormatDirect(Microsoft.Office.Interop.Excel.Border border)
        {
            _border = border;
        }

        public object LineStyle { get => _border.LineStyle; set => _border.LineStyle = value; }

        public object Weight { get => _border.Weight; set => _border.Weight = value; }

        public object Color { get => _border.Color; set => _border.Color = value; }

        public object ColorIndex { get => _border.ColorIndex; set => _border.ColorIndex = value; }
    }
}
