/*
 * Event payload carrying an error message, set once in the constructor and possibly null.
 */
using System;

namespace BelreVo.TaskPane.Panes.OutlookMain.Models
{
    public class SidebarInOutlookErrorEventArgs : EventArgs
    {
        public string? Error { get; private set; }

        public SidebarInOutlookErrorEventArgs(string? error)
        {
            Error = error;
        }
    }
}
