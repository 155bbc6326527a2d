/*
 * Event data carrying the FormulaSelection for an FQL code selection; the property stays settable
 * after construction.
 */
using System;

namespace BelreVo.TaskPane.Panes.Insert.ViewModels
{
    public class FqlCodeSelectEventArgs : EventArgs
    {
        public FormulaSelection Selection { get; set; }

        public FqlCodeSelectEventArgs(FormulaSelection selection)
        {
            this.Selection = selection;
        }
    }
}
