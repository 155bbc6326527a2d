/*
 * Carries what a control bar needs to render one button. Every property except Tooltip is fixed at
 * construction.
 */
using System;
using System.Windows.Input;

namespace BrataRex.DynamicControlBar
{
    public class ButtonDataModel : ControlDataModel
    {
        public string Name { get; }

        public object Content { get; }

        public string Tooltip { get; set; }

        public ICommand Command { get; }

        public Boolean IsDefault { get; }

        public Boolean IsCancel { get; }

        public ButtonDataModel(string name, object content, ICommand command, string tooltip = "", Boolean isDefault = false, Boolean isCancel = false)
        {
            Name = name;
            Content = content;
            Command = command;

            // A null or empty tooltip leaves Tooltip null rather than empty.
            if (!string.IsNullOrEmpty(tooltip))
            {
                Tooltip = tooltip;
            }

            IsDefault = isDefault;
            IsCancel = isCancel;
        }
    }
}
