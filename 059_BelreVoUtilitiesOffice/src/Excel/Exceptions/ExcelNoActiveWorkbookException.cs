/*
 * Exception type named for Excel having no active workbook, with the three standard constructors.
 */
using System;

namespace BelreVo.Utilities.Office.Excel.Exceptions
{
    public class ExcelNoActiveWorkbookException : Exception
    {
        public ExcelNoActiveWorkbookException() { }
        public ExcelNoActiveWorkbookException(string message) : base(message) { }
        public ExcelNoActiveWorkbookException(string message, Exception inner) : base(message, inner) { }
    }
}
