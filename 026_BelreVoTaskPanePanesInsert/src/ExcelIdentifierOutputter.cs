/*
 * Writes the identifier list into Excel instead of formulas, then points each identifier at its
 * new cell. It uses IdentifierOutputGenerator, logs under "IdentifierInserted", swaps formula
 * wording for identifier wording in failure messages, and moves the cursor opposite to the base
 * rule.
 */
using BelreVo.TaskPane.Panes.Insert.ViewModels;
using BelreVo.TaskPane.Lib.Excel;
using System.Collections.Generic;
using BelreVo.TaskPane.Panes.Insert.Properties;

namespace BelreVo.TaskPane.Panes.Insert
{
    public class ExcelIdentifierOutputter : ExcelOutputterBase
    {
        public ExcelIdentifierOutputter(ExcelInsertControlViewModel vm)
            : base(vm, new IdentifierOutputGenerator(), new OutputUsageLogger("IdentifierInserted"))
        {
        }

        protected override string UndoText => "Sidebar Insert";

        protected override void DisplayFailureMessage(string message)
        {
            base.DisplayFailureMessage(message.Replace(Resources.OutputterFormulaForReplace, Resources.OutputterIdentifiersForReplace));
        }


        protected override void PerformInsert(IExcelOutputRange output)
        {
            // Addresses are read before the write. Each identifier takes the next address in
            // order, so the list needs one entry per identifier.
            List<string> addresses = output.GetTargetAddresses();

            base.PerformInsert(output);

            int i = 0;
            foreach (var identifier in _vm.IdentifierListViewModel.Identifiers)
            {
                identifier.SetValue("=" + addresses[i++]);
            }
        }

        protected override bool ShouldMoveCursorHorizontallyAfterOutput(IExcelOutputRange output)
        {
            return !base.ShouldMoveCursorHorizontallyAfterOutput(output);
        }
    }
}
