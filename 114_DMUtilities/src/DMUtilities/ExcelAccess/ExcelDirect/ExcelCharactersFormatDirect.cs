/*
 * Wraps an Excel Characters object so a caller can pick a sub-run by start and length and get it
 * back as a character format.
 */
using Microsoft.Office.Interop.Excel;
using DMUtilities.ExcelAccess.Base;

namespace DMUtilities.ExcelAccess.ExcelDirect
{
    public class ExcelCharactersFormatDirect : IExcelCharactersFormat
    {
        private readonly Characters _characters;

        public ExcelCharactersFormatDirect(Characters characters)
        {
            _characters = characters;
        }

        public IExcelCharacterFormat this[int start, int length]
        {
            get
            {
                // The sub-run is taken from the parent Range rather than from _characters, and a
                // parent that isn't a Range yields null.
                return _characters.Parent is Range range ? new ExcelCharacterFormatDirect(range.Characters[start, length]) : null;
            }
        }

        public int Count => _characters.Count;
    }
}
