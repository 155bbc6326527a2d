/*
 * Event data with a name, description and definition for a custom formula.
 */
using System;

using BelreVo.TaskPane.Lib;

namespace BelreVo.TaskPane.Panes.Insert.ViewModels
{
    public class UseCustomFormulaDefinitionEventArgs : EventArgs
    {
        public String Name { get; set; }
        public String Description { get; set; }
        public String Definition { get; set; }
    }
}
