using BelreVo.TaskPane.Panes.Insert.ViewModels;
using BelreVo.TaskPane.Lib.Excel;
using BelreVo.TaskPane.Lib;
using System.Windows.Forms;
using BelreVo.TaskPane.Panes.Insert.Properties;
using BelreVo.TaskPane.Panes.Insert.Controls;

namespace BelreVo.TaskPane.Panes.Insert
{
    /// <summary>
    /// Replaces an existing formula in place. It logs "FormulaEdited" and uses "Sidebar Edit" as
    /// the undo label.
    /// </summary>
    public class ExcelEditOutputter : ExcelFormulaOutputter
    {
        public ExcelEditOutputter(ExcelEditControlViewModel vm)
            : base(vm, new FormulaOutputUsageLogger("FormulaEdited", vm))
        {
        }

        protected override string UndoText => "Sidebar Edit";

        protected override IExcelOutputRange GetIgnoreRange(IExcelOutputRange output)
        {
            // The cells of the formula being edited are ignored, so the edit does not count as
            // overwriting itself.
            return output.GetCurrentFormulaRange(true, false);
        }

        internal override bool IsTargetAreaClear(IExcelOutputRange output, IExcelOutputRange ignoreRange)
        {
            if (App.IsDynamicArrayAware)
                return true; // only *sacrificial* cells are impacted by dynamic arrays, and they are excluded in output.IsTargetAreaClear
            return output.IsTargetAreaClear(ignoreRange);
        }

        protected override void PerformInsert(IExcelOutputRange output)
        {
            // Captured before the active range is cleared, so the original formulas can be written
            // back if the new write fails.
            IExcelOutputRange validCells = output.GetCurrentFormulaRange(false, true);
            Globals.ExcelApplication.ClearActiveRangeOrCellContents();

            try
            {
                base.PerformInsert(output);
            }
            catch (OutputException e)
            {
                //We need to revert the top-left cell here as well as any unreplaced formulas so that
                //it returns back to its original state instead of #NAME
                //The top-left cell is where we are able to see and replace inner FQL formulas so it
                //hasn't been replaced yet
                base.PerformInsert(validCells);
                // The new exception keeps the original message for display and holds the original
                // as its inner exception.
                throw new OutputException(e.Message, e);
            }
        }


        private void AdjustForDatesAndHeaders()
        {
            if (!_vm.Options.OutputDates && !_vm.Options.OutputCompanyNames && !_vm.Options.OutputItemDescriptions)
                return;

            int rowCorrection = _vm.Options.OutputDates ? -1 : 0;

            int colCorrection = 0;
            if (_vm.Options.OutputCompanyNames)
                colCorrection--;
            if (_vm.Options.OutputItemDescriptions)
                colCorrection--;

            int rowMove, colMove;

            if (_vm.Options.VerticalLayout)
            {
                rowMove = colCorrection;
                colMove = rowCorrection;
            }
            else
            {
                rowMove = rowCorrection;
                colMove = colCorrection;
            }

            Globals.ExcelApplication.MoveActiveCell(rowMove, colMove);
        }
    }
}
