/*
 * Parses whichever cell is active in Excel when the parser is constructed.
 */
namespace BelreVo.TaskPane.Lib.Excel
{
    public class ActiveCellFormulaParser : ExcelFormulaParser
    {
        public ActiveCellFormulaParser()
            : base(Globals.ExcelApplication.ActiveCell)
        {
        }
    }
}
