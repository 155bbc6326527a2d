namespace BelreVo.Utilities.Office.Outlook
{
    /// <summary>
    /// This stores the different types our our source Outlook mail obj
    /// </summary>
    public enum OutlookObjType
    {
        /// <summary>
        /// Zero is the invalid default, so an unset value is never read as Mail.
        /// </summary>
        Invalid = 0,

        Mail,

        Appointment,

        Folder,

        // An item open in an editor (a mail being written).
        Editor,

        // The names the Outlook pane (019) gives these.
        UNKNOWN = Invalid,
        None = Invalid,
        Unclassified = Invalid,
        Message = Mail,
        olAppointment = Appointment,
    }
}
