/*
 * Exception type named for an Excel sheet that cannot be found, with the three standard
 * constructors.
 */
using System;

namespace BelreVo.Utilities.Office.Excel.Exceptions
{
    public class ExcelSheetNotFoundException : Exception
    {
        public ExcelSheetNotFoundException() { }
        public ExcelSheetNotFoundException(string message) : base(message) { }
        public ExcelSheetNotFoundException(string message, Exception inner) : base(message, inner) { }
    }
}
