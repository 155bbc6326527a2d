/*
 * Carries the content, command and optional tooltip for one hyperlink in a control bar. An empty
 * tooltip leaves Tooltip null.
 */
using System.Windows.Input;

namespace BrataRex.DynamicControlBar
{
    public class HyperlinkDataModel : ControlDataModel
    {
        public object Content { get; }

        public ICommand Command { get; }

        public string Tooltip { get; set; }

        public HyperlinkDataModel(object content, ICommand command, string tooltip = "")
        {
            Content = content;
            Command = command;

            if (!string.IsNullOrEmpty(tooltip))
            {
                Tooltip = tooltip;
            }
        }
    }
}
