/*
 * Exception type named for an Excel range that is invalid, with the three standard constructors.
 */
using System;

namespace BelreVo.Utilities.Office.Excel.Exceptions
{
    public class ExcelRangeInvalidException : Exception
    {
        public ExcelRangeInvalidException() { }
        public ExcelRangeInvalidException(string message) : base(message) { }
        public ExcelRangeInvalidException(string message, Exception inner) : base(message, inner) { }
    }
}
