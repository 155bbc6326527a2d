/*
 * Exception type named for Excel being in cell edit mode, with the three standard constructors.
 */
using System;

namespace BelreVo.Utilities.Office.Excel.Exceptions
{
    public class ExcelEditModeException : Exception
    {
        public ExcelEditModeException() { }
        public ExcelEditModeException(string message) : base(message) { }
        public ExcelEditModeException(string message, Exception inner) : base(message, inner) { }
    }
}
