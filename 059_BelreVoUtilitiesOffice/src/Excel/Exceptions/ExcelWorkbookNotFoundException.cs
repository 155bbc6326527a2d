/*
 * Exception type named for an Excel workbook that cannot be found, with the three standard
 * constructors.
 */
using System;

namespace BelreVo.Utilities.Office.Excel.Exceptions
{
    public class ExcelWorkbookNotFoundException : Exception
    {
        public ExcelWorkbookNotFoundException() { }
        public ExcelWorkbookNotFoundException(string message) : base(message) { }
        public ExcelWorkbookNotFoundException(string message, Exception inner) : base(message, inner) { }
    }
}
