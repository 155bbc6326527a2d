using System.Windows.Input;
using BelreVo.Utilities.Atlas;

namespace BelreVo.TaskPane.Lib
{
    /// <summary>
    /// A message a pane shows in place of its content (not connected, nothing to show, loading),
    /// as StatusMessageControl displays it.
    /// </summary>
    public class StatusMessageViewModel : ViewModelBase
    {
        public StatusMessageViewModel(string message = "")
        {
            Message = message;
        }

        public string Message { get; }
    }

    /// <summary>
    /// A status message with a link that runs a command (connect, retry, learn more), then an
    /// optional text after the link and a tool tip.
    /// </summary>
    public class ClickHereStatusMessageViewModel : StatusMessageViewModel
    {
        public ClickHereStatusMessageViewModel(string message, string clickHereText, ICommand clickHereCommand, string messageAfterClickHere = "", string toolTip = "")
            : base(message)
        {
            ClickHereText = clickHereText;
            ClickHereCommand = clickHereCommand;
            MessageAfterClickHere = messageAfterClickHere;
            ToolTip = string.IsNullOrEmpty(toolTip) ? null : toolTip;
        }

        public string ClickHereText { get; }

        public ICommand ClickHereCommand { get; }

        public string MessageAfterClickHere { get; }

        public string ToolTip { get; }
    }
}
