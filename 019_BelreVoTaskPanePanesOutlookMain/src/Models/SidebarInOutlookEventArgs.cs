/*
 * Wraps one SidebarInOutlookEvent as event arguments; the event object is held by reference, so
 * handlers see and can change the same instance the raiser holds.
 */
using System;

namespace BelreVo.TaskPane.Panes.OutlookMain.Models
{
    public class SidebarInOutlookEventArgs : EventArgs
    {
        private readonly SidebarInOutlookEvent _event;

        public SidebarInOutlookEvent Event
        {
            get
            {
                return _event;
            }
        }

        public SidebarInOutlookEventArgs(SidebarInOutlookEvent sidebarInOutlookEvent)
        {
            _event = sidebarInOutlookEvent;
        }
    }
}
