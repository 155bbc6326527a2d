/*
 * Pairs an attendee role with a separate organizer flag; the default struct holds Unknown and
 * false.
 */
namespace BelreVo.Utilities.Office.Outlook
{
    public struct OutlookMeetingRecipientDetail
    {
        public OutlookMeetingAttendeeType TypeOfAttendee;
        public bool IsOrganizer;
    }
}
