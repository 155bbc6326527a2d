namespace BelreVo.Utilities.Office.Outlook
{
    public enum OutlookAppointmentBusyStatus
    {
        /// <summary>
        /// Zero means no status has been set; the other values follow the meaning of Outlook's own
        /// busy states.
        /// </summary>
        None = 0,

        Free = 1,
        //     The busy status is Free.

        Tentative = 2,
        //     The busy status is Tentative.

        Busy = 3,
        //     The busy status is Busy.

        OutOfOffice = 4,
        //     The busy status is Out of Office.

        olOutOfOffice = OutOfOffice,
    }
}
