using System;

namespace BelreVo.Utilities.Office.Outlook
{
    /// <summary>
    /// Marked as flags, so these values can be combined; sending an item raises Send and Close
    /// together.
    /// </summary>
    [Flags]
    public enum OutlookAppointmentEventType
    {
        /// <summary>
        /// Zero combines with nothing, so it stands for no known event.
        /// </summary>
        Unknown = 0,
        //Item is deleted.
        Delete = 64,
        //Event raised when a user clicks Save, the item is saved using code, or after executing the Dismiss method on a ReminderCollection object. 
        Write = 128,
        //An item is sent as a meeting update. When an item is sent, the following 2 events occur: Send and Close.
        Send = 256,
        //The item is closed. The Send event always accompanies the Close event when an item is sent.
        Close = 512,
        // The names Chronos (063) gives these events; a cancellation sent to the invitees is its own.
        OutlookNoEvent = Unknown,
        OutlookAppointmentEventBeforeDelete = Delete,
        NewAppointment = Delete,
        OutlookAppointmentEventCancelerInvitation = 1024,
        // The names the sidebar gives a meeting's cancellation and its forwarding.
        MeetingCancelled = OutlookAppointmentEventCancelerInvitation,
        MeetingForwarded = 2048,
        // The Outlook pane's (019) names: no event, and a meeting accepted and sent.
        None = Unknown,
        ACTION_ACCEPT = Send
    }
}
