/*
 * Exception type named for an Excel application that is busy, with the three standard
 * constructors.
 */
using System;

namespace BelreVo.Utilities.Office.Excel.Exceptions
{
    public class ExcelAppIsBusyException : Exception
    {
        public ExcelAppIsBusyException() { }
        public ExcelAppIsBusyException(string message) : base(message) { }
        public ExcelAppIsBusyException(string message, Exception inner) : base(message, inner) { }
    }
}
