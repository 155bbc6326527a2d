// Stands in for Office (Outlook): an appointment, and the class behind it.
using System;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Outlook
{
    [ComImport, Guid("B9B93299-C3C1-4279-81D4-3C621D3B4630")]
    public interface _AppointmentItem
    {
        OlObjectClass Class { get; }

        /// <summary>Empty until the item is saved.</summary>
        string EntryID { get; }

        string Subject { get; set; }
        string Body { get; set; }
        string Location { get; set; }
        DateTime Start { get; set; }
        DateTime End { get; set; }
        string Organizer { get; }
        dynamic Parent { get; }
        NameSpace Session { get; }
        Inspector GetInspector { get; }
        void Save();
        void Send();
        void Display([Optional] object Modal);
        void Close(OlInspectorClose SaveMode);
        void Delete();
        Application Application { get; }
        bool Saved { get; }
        string Categories { get; set; }
        OlBusyStatus BusyStatus { get; set; }
        OlMeetingStatus MeetingStatus { get; set; }
        DateTime StartUTC { get; set; }
        DateTime EndUTC { get; set; }
        bool IsRecurring { get; }
        OlRecurrenceState RecurrenceState { get; }
        string GlobalAppointmentID { get; }
        OlRemoteStatus MarkForDownload { get; set; }
        string RequiredAttendees { get; set; }
        string OptionalAttendees { get; set; }
        int OutlookInternalVersion { get; }
        int ReminderMinutesBeforeStart { get; set; }
        bool ReminderSet { get; set; }
        PropertyAccessor PropertyAccessor { get; }
        UserProperties UserProperties { get; }
        Recipients Recipients { get; }

        /// <summary>The stand-in's appointments do not recur, so this throws, as Outlook does for one that does not.</summary>
        RecurrencePattern GetRecurrencePattern();
    }

    [ComImport, Guid("6453F45A-3E3E-4803-822B-189F99E76770")]
    public interface AppointmentItem : _AppointmentItem, ItemEvents_10_Event
    {
    }

    /// <summary>A new appointment starts at the next full hour and lasts 30 minutes, as in Outlook.</summary>
    public class AppointmentItemClass : AppointmentItem, IItem
    {
        internal AppointmentItemClass(NameSpaceClass session)
        {
            State = new ItemState(this, session, OlDefaultFolders.olFolderCalendar);
            DateTime now = DateTime.Now;
            Start = new DateTime(now.Year, now.Month, now.Day, now.Hour, 0, 0).AddHours(1);
            End = Start.AddMinutes(30);
            Recipients = new RecipientsClass(session);
            GlobalAppointmentID = Guid.NewGuid().ToString("N").ToUpperInvariant();
        }

        public void Delete() => State.Delete();
        public Application Application => State.Session.App;
        public bool Saved => State.Saved;
        public string Categories { get; set; } = "";
        public OlBusyStatus BusyStatus { get; set; } = OlBusyStatus.olBusy;
        public OlMeetingStatus MeetingStatus { get; set; } = OlMeetingStatus.olNonMeeting;

        public DateTime StartUTC
        {
            get => Start.ToUniversalTime();
            set => Start = value.ToLocalTime();
        }

        public DateTime EndUTC
        {
            get => End.ToUniversalTime();
            set => End = value.ToLocalTime();
        }

        public bool IsRecurring => false;
        public OlRecurrenceState RecurrenceState => OlRecurrenceState.olApptNotRecurring;
        public string GlobalAppointmentID { get; }
        public OlRemoteStatus MarkForDownload { get; set; } = OlRemoteStatus.olRemoteStatusNone;
        public string RequiredAttendees { get; set; } = "";
        public string OptionalAttendees { get; set; } = "";

        /// <summary>The version of Outlook that last saved the item; 0 for one never saved.</summary>
        public int OutlookInternalVersion => State.EntryID.Length == 0 ? 0 : 160000;

        public int ReminderMinutesBeforeStart { get; set; } = 15;
        public bool ReminderSet { get; set; } = true;
        public PropertyAccessor PropertyAccessor => State.PropertyAccessor;
        public UserProperties UserProperties => State.UserProperties;
        public Recipients Recipients { get; }

        public RecurrencePattern GetRecurrencePattern()
        {
            throw new COMException("The appointment does not recur.");
        }

        event ItemEvents_10_BeforeDeleteEventHandler ItemEvents_10_Event.BeforeDelete { add => State.Events.BeforeDelete += value; remove => State.Events.BeforeDelete -= value; }
        event ItemEvents_10_WriteEventHandler ItemEvents_10_Event.Write { add => State.Events.Write += value; remove => State.Events.Write -= value; }
        event ItemEvents_10_SendEventHandler ItemEvents_10_Event.Send { add => State.Events.Send += value; remove => State.Events.Send -= value; }
        event ItemEvents_10_CloseEventHandler ItemEvents_10_Event.Close { add => State.Events.Close += value; remove => State.Events.Close -= value; }

        ItemState IItem.State => State;
        internal ItemState State { get; }

        public OlObjectClass Class => OlObjectClass.olAppointment;
        public string EntryID => State.EntryID;
        public string Subject { get; set; } = "";
        public string Body { get; set; } = "";
        public string Location { get; set; } = "";
        public DateTime Start { get; set; }
        public DateTime End { get; set; }
        public string Organizer => Environment.UserName;
        public dynamic Parent => State.Folder;
        public NameSpace Session => State.Session;
        public Inspector GetInspector => State.GetInspector;
        public void Save() => State.Save();

        /// <summary>Sends the meeting request: the appointment is saved in the calendar and its inspector closes.</summary>
        public void Send()
        {
            if (!State.Events.OnSend())
                return;
            State.Close(OlInspectorClose.olSave);
        }

        /// <summary>
        /// Modal is ignored, so the call always returns at once, where Outlook with Modal true
        /// waits until the inspector is closed.
        /// </summary>
        public void Display([Optional] object Modal) => State.Display();
        public void Close(OlInspectorClose SaveMode) => State.Close(SaveMode);
    }
}
