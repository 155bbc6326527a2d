/*
 * Exception type named for an Excel sheet that is invalid, with the three standard constructors.
 */
using System;

namespace BelreVo.Utilities.Office.Excel.Exceptions
{
    public class ExcelSheetInvalidException : Exception
    {
        public ExcelSheetInvalidException() { }
        public ExcelSheetInvalidException(string message) : base(message) { }
        public ExcelSheetInvalidException(string message, Exception inner) : base(message, inner) { }
    }
}
