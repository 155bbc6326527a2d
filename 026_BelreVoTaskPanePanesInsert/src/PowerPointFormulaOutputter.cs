/*
 * Inserts a new formula at the PowerPoint text selection inside one undo step labelled "Insert
 * Formula". Its readiness check requires a text selection in a shape range in standard view. Once
 * the preview is cleared, it also asks before writing into a non-empty table cell.
 */
using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Lib.PowerPoint;
using BelreVo.TaskPane.Panes.Insert.ViewModels;
using BelreVo.Utilities.Office.PowerPoint;

using Res = BelreVo.TaskPane.Panes.Insert.Properties.Resources;

namespace BelreVo.TaskPane.Panes.Insert
{
    public class PowerPointFormulaOutputter : PowerPointFormulaOutputterBase
    {
        public PowerPointFormulaOutputter(InsertControlViewModelBase vm)
            : base(vm)
        {
        }

        protected override bool DoOutput(PowerPointOutputText powerPointOutputText)
        {
            using (new Undo(Globals.PowerPointApplication).UndoWrapper("Insert Formula"))
                return powerPointOutputText.OutputToPowerPoint(true);
        }

        protected override bool IsPowerPointReadyForInsert(bool isPreviewCleared)
        {
            if (!base.IsPowerPointReadyForInsert(isPreviewCleared))
                return false;

            // All three conditions are required; if any one fails, the same select-text message is
            // shown.
            if (!Globals.PowerPointApplication.HasTextSelection ||
                !Globals.PowerPointApplication.IsSelectionInShapeRange || 
                !Globals.PowerPointApplication.IsInStandardView)
            {
                FdsMessageBox.Show(Res.PleaseSelectTextRange);
                return false;
            }

            // The table prompt appears only on the second check, when isPreviewCleared is true.
            // Writing proceeds only if the first button, "OK" at index 0, is chosen.
            return !isPreviewCleared ||
                !Globals.PowerPointApplication.IsSelectionInNonEmptyTableCell ||
                FdsMessageBox.Show(Res.OutputterPptTableOverwriteMsg, new[] { "OK", "Cancel" }) == 0;
        }
    }
}
