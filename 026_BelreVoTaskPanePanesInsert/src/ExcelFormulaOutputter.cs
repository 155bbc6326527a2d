/*
 * Shared base for the Excel outputters that write formulas. Its generator is the current options
 * mode cast to IExcelOutputGenerator. After a successful write it deselects every formula and
 * resets the workspace, then lets the base move the cursor.
 */
using BelreVo.TaskPane.Panes.Insert.ViewModels;
using BelreVo.TaskPane.Lib.Excel;
using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Panes.Insert.Properties;

namespace BelreVo.TaskPane.Panes.Insert
{
    public abstract class ExcelFormulaOutputter : ExcelOutputterBase
    {
        public ExcelFormulaOutputter(InsertControlViewModelBase vm, OutputUsageLogger outputUsageLogger)
            : base(vm, vm.Options.Mode as IExcelOutputGenerator, outputUsageLogger)
        {
        }

        protected override void ResetUI(IExcelOutputRange output)
        {
            using (new HighlightSuspender(_vm))
            {
                _vm.FormulaListViewModel.DeselectAllFormulas();
                _vm.FormulaWorkspaceViewModel.ResetToPlaceholder();
            }

            base.ResetUI(output);
        }

        protected override bool ShouldMoveCursorHorizontallyAfterOutput(IExcelOutputRange output)
        {
            bool horizontal = _vm.Options.VerticalLayout;

            // With several identifiers, no array area and identifiers required, the direction
            // flips. Example: VerticalLayout true, formulas needing identifiers, three identifiers
            // and no array area gives false, so the cursor moves down by output.Height.
            if (_vm.FormulaWorkspaceViewModel.RequiresIdentifiers() && _vm.IdentifierListViewModel.Identifiers.Count > 1 && !output.ContainsArrayArea())
                horizontal = !horizontal;

            return horizontal;
        }
    }
}
