/*
 * Event data carrying a formula instance selection to whoever handles the event.
 */
using BelreVo.Utilities.Atlas;
using System;

namespace BelreVo.TaskPane.Panes.Insert.ViewModels
{
    public class FormulaInstanceSelectionEventArgs : EventArgs
    {
        public FormulaInstanceSelectionEventArgs(FormulaInstanceSelection vm)
        {
            this.FormulaInstanceSelection = vm;
        }

        public FormulaInstanceSelection FormulaInstanceSelection { get; set; }
    }
}
