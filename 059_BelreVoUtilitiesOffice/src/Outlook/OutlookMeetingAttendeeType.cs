/*
 * Attendee roles, with Unknown as zero, the value an unset field holds.
 */
namespace BelreVo.Utilities.Office.Outlook
{
    public enum OutlookMeetingAttendeeType
    {
        Unknown = 0,
        Organizer,
        AttendeeRequired,
        AttendeeOptional,
        Resource
    }
}
