namespace BelreVo.Utilities.Office.Outlook
{
    /// <summary>
    /// Class that maintains attendee information for Outlook Appointments
    /// </summary>
    public class OutlookMeetingAttendee : OutlookEntity
    {
        /// <summary>
        /// Type and organizer flag are read through this detail on every access; a null detail
        /// makes those getters throw.
        /// </summary>
        private readonly OutlookMeetingRecipientDetail _recipientDetail;

        /// <summary>
        /// Gets the Attendee Type
        /// </summary>
        /// <remarks>
        /// Required, Optional or Resource
        /// </remarks>
        public OutlookMeetingAttendeeType TypeOfAttendee
        {
            // Throws NullReferenceException if the constructor got a null recipient detail.
            get { return _recipientDetail.TypeOfAttendee; }
        }

        /// <summary>
        /// Gets a bool indicator if Attendee is the organizer of the meeting
        /// </summary>
        public bool IsOrganizer
        {
            get { return _recipientDetail.IsOrganizer; }
        }

        /// <summary>
        /// Outlook Meeting Attendee constructionn
        /// </summary>
        /// <param name="name">Name associated with the attendee</param>
        /// <param name="addressLDAP">LDAP address associated with the attendee</param>
        /// <param name="addressSMTP">SMTP address associated with the attendee</param>
        /// <param name="recipientDetail">Recipient detail associated with this appointment</param>
        public OutlookMeetingAttendee(string name, string addressLDAP, string addressSMTP, OutlookMeetingRecipientDetail recipientDetail)
            : base(name, addressLDAP, addressSMTP)
        {
            _recipientDetail = recipientDetail;
        }
    }
}
