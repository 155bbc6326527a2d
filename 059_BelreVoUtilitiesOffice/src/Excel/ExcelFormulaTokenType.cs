/*
 * Gives the main kind of an Excel formula token, such as operand, function, argument, operator
 * position or whitespace.
 */
namespace BelreVo.Utilities.Office.Excel
{
    public enum ExcelFormulaTokenType
    {
        Noop,
        Operand,
        Function,
        Subexpression,
        Argument,
        OperatorPrefix,
        OperatorInfix,
        OperatorPostfix,
        Whitespace,
        Unknown
    }
}
