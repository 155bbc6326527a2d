/*
 * Classifies an Excel formula token in finer detail, such as text, number, range or operator kind.
 */
namespace BelreVo.Utilities.Office.Excel
{
    public enum ExcelFormulaTokenSubtype
    {
        Nothing,
        Start,
        Stop,
        Text,
        Number,
        Logical,
        Error,
        Range,
        Math,
        Concatenation,
        Intersection,
        Union
    }
}
