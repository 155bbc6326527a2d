/*
 * Defines hookable Outlook event kinds as bit flags, plus the qualifications and responses for an
 * event.
 */
using System;

namespace BelreVo.TaskPane.Panes.OutlookMain.Models
{
    [Flags]
    public enum SidebarInOutlookEventType
    {
        None = 0,
        /// <summary>
        /// Each member is one distinct bit, so values combine: Send | ItemClose = 256 + 512 = 768.
        /// </summary>
        ItemDelete = 1 << 6,
        ItemWrite = 1 << 7,
        Send = 1 << 8,
        ItemClose = 1 << 9,
        SelectionChange = 1 << 12,
        ParsingInitialised = 1 << 14,
        ParsingCompleted = 1 << 15,
        ProcessDocumentRequestReceived = 1 << 20,
        TriggerUpdated = 1 << 21
    }

    public enum SidebarInOutlookEventQualification
    {
        None,
        CloseOnCompletion
    }

    public enum SidebarInOutlookEventResponse
    {
        Acknowledge = 1,
        Discard = 2,
        Process = 3
    }
}
