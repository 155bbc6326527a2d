/*
 * Defines a link that raises the Outlook events selected in HookedEvents; the subscriber then
 * qualifies or responds to each event by its sequence number.
 */
using BelreVo.TaskPane.Panes.OutlookMain.Models;
using System;

namespace BelreVo.TaskPane.Panes.OutlookMain.Interfaces
{
    public interface ISidebarInOutlookLink
    {
        /// <summary>
        /// A flags value, so several event types can be hooked at once.
        /// </summary>
        SidebarInOutlookEventType HookedEvents { get; set; }

        event EventHandler<SidebarInOutlookEventArgs> OutlookEventHandler;

        event EventHandler<SidebarInOutlookErrorEventArgs> OutlookEventErrorHandler;

        ISioContext SioContext { get; }
                
        void QualifyEvent(int seqNo, SidebarInOutlookEventQualification qualification);

        void RespondToEvent(int seqNo, SidebarInOutlookEventResponse response);

    }
}
