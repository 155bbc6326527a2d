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
    }

    [ComImport, Guid("6453F45A-3E3E-4803-822B-189F99E76770")]
    public interface AppointmentItem : _AppointmentItem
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
        }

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
            State.Close(OlInspectorClose.olSave);
        }

        public void Display([Optional] object Modal) => State.Display();
        public void Close(OlInspectorClose SaveMode) => State.Close(SaveMode);
    }
}
