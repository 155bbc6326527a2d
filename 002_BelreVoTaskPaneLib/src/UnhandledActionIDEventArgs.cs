using System;

namespace BelreVo.TaskPane.Lib
{
    /// <summary>
    /// An action ID that the pane manager passed on to the panes.
    /// </summary>
    public class UnhandledActionIDEventArgs : EventArgs
    {
        public UnhandledActionIDEventArgs(string actionID)
        {
            ActionID = actionID;
        }

        public string ActionID { get; }
    }
}
