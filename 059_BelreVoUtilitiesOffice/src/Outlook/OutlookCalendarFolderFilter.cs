/*
 * Marks a folder as a calendar only when its default message class exactly equals the appointment
 * class, compared ordinally and case-sensitively.
 */
using System;

#nullable enable
namespace BelreVo.Utilities.Office.Outlook
{
    using Outlook = Microsoft.Office.Interop.Outlook;
    public class OutlookCalendarFolderFilter : IFolderFilter
    {
        private const string AppointmentMessageClass = "IPM.Appointment";
        public bool IsMatch(OutlookFolder folder)
        {
            // A null message class never matches.
            if (String.CompareOrdinal(folder.DefaultMessageClass, AppointmentMessageClass)
                == 0)
            {
                return true;
            }
            return false;
        }

    }

}
#nullable disable
