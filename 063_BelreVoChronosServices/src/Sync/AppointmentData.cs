/*
 * Plain data holder for one calendar event. FeedParser sets the fields it recognises and
 * SetReminder, while ReminderInMinutes and BusyStatus keep their defaults there.
 */
using System;
using System.Collections.Generic;

using BelreVo.Utilities.Office.Outlook;

namespace BelreVo.Chronos.Services.Sync
{
    class AppointmentData : IAppointmentData
    {
        public DateTime? StartTime { get; set; }

        public TimeSpan? Duration { get; set; }

        public IList<string> Categories { get; set; }

        public string UniqueId { get; set; }

        public string Summary { get; set; }

        public string Description { get; set; }

        public string Location { get; set; }

        public bool SetReminder { get; set; }

        public int? ReminderInMinutes { get; set; }

        public OutlookAppointmentBusyStatus? BusyStatus { get; set; }

        public IDictionary<string, string> Properties { get; private set; }

        public AppointmentData()
        {
            // Created here so Properties is never null; callers can add entries but cannot replace
            // the dictionary, because the setter is private.
            Properties = new Dictionary<string, string>();
        }
    }
}
