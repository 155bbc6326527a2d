/*
 * Describes an appointment as read-only values, most of them nullable, plus a string dictionary of
 * extra properties. Only ReminderInMinutes and BusyStatus also have setters, so those two can be
 * changed after the object exists.
 */
using System;
using System.Collections.Generic;

namespace BelreVo.Utilities.Office.Outlook
{
    public interface IAppointmentData
    {
        DateTime? StartTime { get; }
        TimeSpan? Duration { get; }
        IList<string> Categories { get; }
        string UniqueId { get; }
        string Summary { get; }
        string Description { get; }
        string Location { get; }
        bool SetReminder { get; }
        int? ReminderInMinutes { get; set; }
        OutlookAppointmentBusyStatus? BusyStatus { get; set; }        
        IDictionary<string, string> Properties { get; }
    }
}
