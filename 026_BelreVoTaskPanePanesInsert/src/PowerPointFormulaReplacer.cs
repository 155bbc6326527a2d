/*
 * Edits an existing PowerPoint formula in place. The guid given at construction picks the target
 * for ReplaceInPowerPoint, inside one undo step labelled "Edit Formula".
 */
using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Lib.PowerPoint;
using BelreVo.TaskPane.Panes.Insert.ViewModels;
using BelreVo.Utilities.Office.PowerPoint;

using Res = BelreVo.TaskPane.Panes.Insert.Properties.Resources;

namespace BelreVo.TaskPane.Panes.Insert
{
    public class PowerPointFormulaReplacer : PowerPointFormulaOutputterBase
    {
        private readonly string _guid;

        public PowerPointFormulaReplacer(InsertControlViewModelBase vm, string guid)
            : base(vm)
        {
            _guid = guid;
        }

        protected override bool DoOutput(PowerPointOutputText powerPointOutputText)
        {
            using (new Undo(Globals.PowerPointApplication).UndoWrapper("Edit Formula"))
                return powerPointOutputText.ReplaceInPowerPoint(_guid);
        }
    }
}
