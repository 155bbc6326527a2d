/*
 * Holds the header text, command and optional string parameter, null by default, of one tools menu
 * entry for a view to bind to.
 */
using System.Windows.Input;

namespace ScriptBuilder
{
    public class ToolsMenuItem
    {
        public ToolsMenuItem(string header, System.Windows.Input.ICommand command, string commandParameter = null)
        {
            this.Header = header;
            this.Command = command;
            this.CommandParameter = commandParameter;
        }

        public string Header { get; set; }
        public ICommand Command { get; set; }
        public string CommandParameter { get; set; }
    }
}
