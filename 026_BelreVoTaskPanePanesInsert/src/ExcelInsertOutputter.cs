/*
 * Plain formula insertion into Excel. It keeps every ExcelFormulaOutputter behaviour and only sets
 * the "FormulaInserted" log entry and the "Sidebar Insert" undo label.
 */
using BelreVo.TaskPane.Panes.Insert.ViewModels;
using BelreVo.TaskPane.Lib.Excel;
using System.Windows.Forms;
using BelreVo.TaskPane.Panes.Insert.Properties;
using BelreVo.TaskPane.Lib;

namespace BelreVo.TaskPane.Panes.Insert
{
    public class ExcelInsertOutputter : ExcelFormulaOutputter
    {
        public ExcelInsertOutputter(ExcelInsertControlViewModel vm)
            : base(vm, new FormulaOutputUsageLogger("FormulaInserted", vm))
        { }

        protected override string UndoText => "Sidebar Insert";
    }
}
