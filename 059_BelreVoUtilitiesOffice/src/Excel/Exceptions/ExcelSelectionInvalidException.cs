/*
 * Exception type named for an Excel selection that is invalid, with the three standard
 * constructors.
 */
using System;

namespace BelreVo.Utilities.Office.Excel.Exceptions
{
    public class ExcelSelectionInvalidException : Exception
    {
        public ExcelSelectionInvalidException() { }
        public ExcelSelectionInvalidException(string message) : base(message) { }
        public ExcelSelectionInvalidException(string message, Exception inner) : base(message, inner) { }
    }
}
