namespace BelreVo.Utilities.Office.Outlook
{
    public enum OutlookAppointmentRecurrence
    {
        /// <summary>
        /// Zero is a plain single appointment; the other values tell apart a series, one occurrence
        /// and a changed occurrence.
        /// </summary>
        NonRecurring = 0,
        Instance = 1,
        Exception = 2,
        Series = 3,
        // The names Chronos (063) gives a single appointment.
        OutlookAppointmentNotARecurringEvent = NonRecurring,
        NotRecurring = NonRecurring,
        // The Outlook pane's (019) name.
        None = NonRecurring,
    }
}
