/*
 * Event data carrying a formula definition view model to whoever handles the event.
 */
using BelreVo.Utilities.Atlas;
using System;

namespace BelreVo.TaskPane.Panes.Insert.ViewModels
{
    public class FormulaDefinitionEventArgs : EventArgs
    {
        public FormulaDefinitionViewModel FormulaDefinitionViewModel { get; set; }

        public FormulaDefinitionEventArgs(FormulaDefinitionViewModel vm)
        {
            this.FormulaDefinitionViewModel = vm;
        }
    }
}
