/*
 * Checks that ResearchMeetingAdapter stores research data on an occurrence's series and reads it
 * back through the occurrence. The nested Appointment class implements AppointmentItem with fixed
 * or do-nothing members and a real attachment collection. Two instances are built: a series
 * (master) with no parent, and an occurrence whose Parent is that series. The occurrence is
 * wrapped in an OutlookAppointment and handed to the adapter.
 */
using System;
using BelreVo.Chronos.Services.Research;
using BelreVo.Utilities.Office.Outlook;
using Microsoft.Office.Interop.Outlook;
using Xunit;

namespace BelreVo.Chronos.Services.Tests
{
    public class ResearchMeetingAdapterTests
    {
        [Fact]
        public void AnOccurrenceReportsTheResearchStoredOnItsSeries()
        {
            // The master is the end of the Parent chain, so it gets no series.
            var series = new Appointment(OlRecurrenceState.olApptMaster, null);
            var occurrence = new OutlookAppointment(new OutlookObjKey("store", "entry"), new Appointment(OlRecurrenceState.olApptOccurrence, series));
            var adapter = new ResearchMeetingAdapter(occurrence);

            Assert.True(adapter.SetResearchData("<research/>"));

            // The attachment lands on the series object, not on the occurrence passed to the
            // adapter.
            Assert.Equal(1, series.Attachments.Count);
            // Reading through the occurrence finds the data saved on the series.
            Assert.Equal("<research/>", adapter.FetchResearchData());
            Assert.True(adapter.HasResearchData());
        }

        /// <summary>
        /// The stand-in's appointments neither recur nor hold attachments, so an occurrence and its
        /// series are made here: Outlook gives an occurrence's series as its Parent.
        /// </summary>
        public class Appointment : AppointmentItem
        {
            /// <summary>
            /// The recurrence state and Parent have getters only, so an appointment keeps the role
            /// it is built with.
            /// </summary>
            public Appointment(OlRecurrenceState recurrenceState, Appointment series)
            {
                RecurrenceState = recurrenceState;
                // Parent is dynamic to match the interop's untyped Parent; it is null for a
                // master.
                Parent = series;
            }

            /// <summary>
            /// Each appointment owns one attachment collection for its lifetime, so data written by
            /// SetResearchData is still there for the later reads.
            /// </summary>
            public AttachmentsClass Attachments { get; } = new AttachmentsClass();
            public OlRecurrenceState RecurrenceState { get; }
            public dynamic Parent { get; }
            public DateTime Start { get; set; } = new DateTime(2024, 3, 4, 9, 30, 0);
            public DateTime End { get; set; }
            public OlObjectClass Class => OlObjectClass.olAppointment;
            public string EntryID => "entry";
            public string Subject { get; set; }
            public string Body { get; set; }
            public string Location { get; set; }
            public string Organizer => null;
            public NameSpace Session => null;
            public Inspector GetInspector => null;
            public Application Application => null;
            public bool Saved => true;
            public string Categories { get; set; }
            public OlBusyStatus BusyStatus { get; set; }
            public OlMeetingStatus MeetingStatus { get; set; }
            public DateTime StartUTC { get; set; }
            public DateTime EndUTC { get; set; }
            /// <summary>
            /// Both masters and occurrences count as recurring here; only olApptNotRecurring does
            /// not.
            /// </summary>
            public bool IsRecurring => RecurrenceState != OlRecurrenceState.olApptNotRecurring;
            public string GlobalAppointmentID => null;
            public OlRemoteStatus MarkForDownload { get; set; }
            public string RequiredAttendees { get; set; }
            public string OptionalAttendees { get; set; }
            public int OutlookInternalVersion => 160000;
            public int ReminderMinutesBeforeStart { get; set; }
            public bool ReminderSet { get; set; }
            public PropertyAccessor PropertyAccessor => null;
            public UserProperties UserProperties => null;
            public Recipients Recipients => null;
            /// <summary>
            /// Save and the other actions do nothing, so all changes live only in these in-memory
            /// objects.
            /// </summary>
            public void Save() { }
            public void Send() { }
            public void Display(object Modal) { }
            public void Close(OlInspectorClose SaveMode) { }
            public void Delete() { }
            public RecurrencePattern GetRecurrencePattern() => null;
            /// <summary>
            /// The events are implemented explicitly with empty add and remove, so any handlers the
            /// adapter attaches are dropped and never raised.
            /// </summary>
            event ItemEvents_10_BeforeDeleteEventHandler ItemEvents_10_Event.BeforeDelete { add { } remove { } }
            event ItemEvents_10_WriteEventHandler ItemEvents_10_Event.Write { add { } remove { } }
            event ItemEvents_10_SendEventHandler ItemEvents_10_Event.Send { add { } remove { } }
            event ItemEvents_10_CloseEventHandler ItemEvents_10_Event.Close { add { } remove { } }
        }
    }
}
