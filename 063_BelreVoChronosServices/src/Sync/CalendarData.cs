/*
 * Holds the appointments FeedParser collected between one BEGIN:VCALENDAR and its END line.
 */
using System.Collections.Generic;

using BelreVo.Utilities.Office.Outlook;

namespace BelreVo.Chronos.Services.Sync
{
    class CalendarData : ICalendarData
    {
        public IList<IAppointmentData> Appointments { get; set; }
    }
}
