/*
 * Exception for a shape ID that cannot be found. The ID constructor builds a message such as
 * "Shape with ID 7 was not found". The class is excluded from code coverage.
 */
using System;
using System.Diagnostics.CodeAnalysis;

namespace BelreVo.Utilities.Office.Excel.Exceptions
{
    [ExcludeFromCodeCoverage]
    public class ExcelShapeNotFoundException : Exception
    {
        public ExcelShapeNotFoundException() { }
        public ExcelShapeNotFoundException(long shapeId) : base(string.Format("Shape with ID {0} was not found", shapeId)) { }
        public ExcelShapeNotFoundException(string message, Exception inner) : base(message, inner) { }
    }
}
