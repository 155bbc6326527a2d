/*
 * Exposes a run of characters from an Excel cell as IExcelCharacterFormat, giving its text, its
 * count and a font wrapper.
 */
using Microsoft.Office.Interop.Excel;
using DMUtilities.ExcelAccess.Base;

namespace DMUtilities.ExcelAccess.ExcelDirect
{
    public class ExcelCharacterFormatDirect : IExcelCharacterFormat
    {
        private readonly Characters _characters;

        public ExcelCharacterFormatDirect(Characters characters)
        {
            _characters = characters;
        }

        public string Text => _characters.Text;

        /// <summary>
        /// A new font wrapper is built on every read.
        /// </summary>
        public IExcelFontFormat Font => new ExcelFontFormatDirect(_characters.Font);

        public int? Count => _characters.Count;
    }
}
