/*
 * Wraps one Outlook object-model appointment item. It reads the item's times, attendees, IDs and
 * calendar through COM, performs save, send, cancel, delete and close on it, and passes the item's
 * Delete, Write, Send and Close events on to ChangeHandler and OnEndOfAction subscribers. Which
 * COM events are attached is kept in HookedEvents. That set is the one requested through
 * HookEvents, plus Close while an uncaught-close handler exists, and it is re-applied whenever the
 * underlying item is swapped. The nested EventSink temporarily replaces SinkSettings so that
 * events raised during the wrapper's own actions are treated as captured. Each action method
 * records its action for the length of the COM call, so a Close event raised meanwhile reports the
 * matching end-of-action type.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Runtime.InteropServices;
using System.Text;
using BelreVo.Utilities.Atlas;
using static BelreVo.Utilities.Atlas.WinApi;
namespace BelreVo.Utilities.Office.Outlook {
    public class OutlookAppointment : OutlookItem {
        public enum MsoVisibleStatus { Visible, NotVisible, Unknown }
        public enum MsoEnabledStatus { Enabled, Disabled, Unknown }
        /// <summary>
        /// Format of key time stamps written by FetchKeyTimeStamp and parsed by FetchOccurrence;
        /// both sides must use it for an occurrence to be found again, and it keeps only whole
        /// seconds.
        /// </summary>
        protected const string TimeStampFormat = "yyyyMMddHHmmss";
        /// <summary>
        /// UniqueID and HasThirdPartyID return null for global appointment IDs shorter than this.
        /// </summary>
        protected const int MinLengthGlobalID = 82;
        /// <summary>
        /// Ribbon control IDs for the Mso* methods; SaveUsingMso executes FileSave.
        /// </summary>
        public const string MsoFileSave = "FileSave";
        public const string MsoMeetingCancel = "CancelMeeting";
        public const string MsoDelete = "Delete";

        /// <summary>
        /// Set of COM events currently attached to OomAppointmentItem; it changes only through the
        /// HookedEvents setter, so each attach has a matching detach.
        /// </summary>
        private OutlookAppointmentEventType _hookedEvents;
        /// <summary>
        /// Set last passed to HookEvents. ReportEvent and the Write and Close handlers test against
        /// this, not against the attached set, which may also hold Close for the uncaught-close
        /// handler.
        /// </summary>
        private OutlookAppointmentEventType _hookedEventsRequested;
        /// <summary>
        /// Action now running on the COM item (Save, Send or Delete), or Unknown. It is set around
        /// each COM call and restored in finally, so a nested action puts back the outer value.
        /// FireEndOfActionOnCloseEvent reads it.
        /// </summary>
        private OutlookAppointmentAction _onProcessOutlookAppointmentAction;
        protected Microsoft.Office.Interop.Outlook.AppointmentItem OomAppointmentItem;
        /// <summary>
        /// Recurrence state cached at construction or by SyncRecurrence; UniqueID and Series use
        /// this cached value, and HasRecurrenceBeenModified compares it with the live one.
        /// </summary>
        private OutlookAppointmentRecurrence _recurrence;
        private EventHandler<EventArgs> _uncaughtCloseEventHandler;
        /// <summary>
        /// When true, a Close event that is not reported to ChangeHandler does not fire
        /// OnEndOfAction.
        /// </summary>
        public bool HasSidebarAttached;
        /// <summary>
        /// Becomes true on the first SetOnEndOfActionEventHandler call, so later calls leave the
        /// handler as it is.
        /// </summary>
        private bool _isSetEndOfAction = false;

        /// <summary>
        /// Assigning a handler or null recomputes the attached events, so Close is added to or
        /// dropped from the attached set unless the requested set already contains it.
        /// </summary>
        public EventHandler<EventArgs> UncaughtCloseEventHandler {
            get { return _uncaughtCloseEventHandler; }
            set {
                _uncaughtCloseEventHandler = value;
                SyncHookedEvents();
            }
        }
        /// <summary>
        /// The setter sets HookedEvents to Unknown first, so the setter's diff is taken against the
        /// old COM item before it is replaced. It then re-applies the saved set to the new item,
        /// skipping either step when that item is null.
        /// </summary>
        protected override object OutlookModelObject {
            get { return OomAppointmentItem; }
            set {
                var oldHookedEvents = HookedEvents;
                if (OomAppointmentItem != null) {
                    HookedEvents = OutlookAppointmentEventType.Unknown;
                }

                OomAppointmentItem = (Microsoft.Office.Interop.Outlook.AppointmentItem)value;

                if (OomAppointmentItem != null) {
                    HookedEvents = oldHookedEvents;
                }
            }
        }
        /// <summary>
        /// Flags that decide how the event handlers treat incoming events; EventSink replaces and
        /// restores them, and the constructor starts them at zero.
        /// </summary>
        protected EventSinkSettings SinkSettings { get; set; }
        public event EventHandler<OutlookAppointmentEventArgs> ChangeHandler;
        public event EventHandler<OutlookAppointmentOnEndOfActionEventArgs> OnEndOfAction;
        /// <summary>
        /// Builds a fresh dictionary on every read, pulling subject, times and location from the
        /// COM item each time; Type is stored as its int value.
        /// </summary>
        public override Dictionary<string, Object> Headers {
            get {
                return new Dictionary<string, dynamic> {
                    { "Type", (int)Type },
                    { "UniqueID", UniqueID },
                    { "CalendarID", CalendarID },
                    { "Title", OomAppointmentItem.Subject },
                    { "Start", OomAppointmentItem.Start },
                    { "End", OomAppointmentItem.End },
                    { "Location", OomAppointmentItem.Location },
                    { "Cancelled", IsCancelled },
                };
            }
        }
        /// <summary>
        /// Identifies the calendar folder holding the item by store ID and entry ID; null when the
        /// parent is not a MAPIFolder or reading either ID throws a COMException.
        /// </summary>
        public virtual OutlookObjKey CalendarID {
            get {
                var calendarOom = OomAppointmentItem.Parent as Microsoft.Office.Interop.Outlook.MAPIFolder;
                if (calendarOom == null)
                    return null;
                string calendarStoreID, calendarEntryID;
                try {
                    calendarStoreID = calendarOom.StoreID;
                    calendarEntryID = calendarOom.EntryID;
                } catch (System.Runtime.InteropServices.COMException) {
                    return null;
                }

                return new OutlookObjKey(calendarStoreID, calendarEntryID);
            }
        }
        public DateTime StartTimeUTC { get { return OomAppointmentItem.StartUTC; } }
        public DateTime EndTimeUTC { get { return OomAppointmentItem.EndUTC; } }
        public string Location { get { return OomAppointmentItem.Location; } }
        public bool IsRecurring { get { return OomAppointmentItem.IsRecurring; } }
        public string RequiredAttendees { get { return OomAppointmentItem.RequiredAttendees; } }
        public string OptionalAttendees { get { return OomAppointmentItem.OptionalAttendees; } }
        /// <summary>
        /// Builds a dictionary keyed by SMTP address from the item's recipients. Unresolved
        /// recipients and those without an address entry are skipped, distribution lists are
        /// expanded into their members, and when an address appears twice the first attendee kept
        /// wins. For example, a list member who is also invited directly yields one entry.
        /// </summary>
        public IDictionary<string, OutlookMeetingAttendee> Attendees {
            get {
                IDictionary<string, OutlookMeetingAttendee> attendees = new Dictionary<string, OutlookMeetingAttendee>();
                foreach (Microsoft.Office.Interop.Outlook.Recipient recipient in OomAppointmentItem.Recipients) {
                    bool? mustRecipientBeExpanded = MustRecipientBeExpanded(recipient);
                    if (!mustRecipientBeExpanded.HasValue)
                        continue;

                    if (mustRecipientBeExpanded.Value) {
                        foreach (var expandedRecipient in OutlookModelTypeFactory.ExpandRecipientAsMeetingAttendees(recipient)) {
                            if (!attendees.ContainsKey(expandedRecipient.AddressSMTP)) attendees.Add(expandedRecipient.AddressSMTP, expandedRecipient);
                        }
                    } else {
                        var newAttendee = OutlookModelTypeFactory.CreateOutlookMeetingAttendee(recipient);
                        if (newAttendee != null) {
                            if (!attendees.ContainsKey(newAttendee.AddressSMTP)) attendees.Add(newAttendee.AddressSMTP, newAttendee);
                        }
                    }
                }
                return attendees;
            }
        }
        /// <summary>
        /// Always empty; only PlainTextContent returns the item body.
        /// </summary>
        public override string HyperTextContent { get { return ""; } }
        public override string PlainTextContent { get { return OomAppointmentItem.Body; } }
        public override OutlookObjType Type { get { return OutlookObjType.Appointment; } }
        /// <summary>
        /// Null for unsaved items or global IDs under 82 characters. Without a third-party ID the
        /// whole global ID is used, but only if it has at least 102 characters. With one, the text
        /// from offset 104 goes through ExtractHexDigString and trailing NUL characters are
        /// dropped. For a cached Instance recurrence the key time stamp is appended after a bar,
        /// giving id|yyyyMMddHHmmss, so occurrences of one series get distinct IDs.
        /// </summary>
        public string UniqueID {
            get {
                if (IsUnsaved)
                    return null;
                string globalID = OomAppointmentItem.GlobalAppointmentID;
                if (string.IsNullOrEmpty(globalID) || globalID.Length < MinLengthGlobalID)
                    return null;
                string uniqueID = null;
                if (!HasThirdPartyID.HasValue || !HasThirdPartyID.Value) {
                    // only valid when > Minimum Length (102)
                    if (globalID.Length >= 102) {
                        uniqueID = globalID;
                    }
                } else {
                    uniqueID = OutlookApplication.ExtractHexDigString(globalID.Substring(104));
                    // trim end <x00>
                    uniqueID = uniqueID.TrimEnd('\x00');
                }
                if (!string.IsNullOrEmpty(uniqueID) && _recurrence == OutlookAppointmentRecurrence.Instance) {
                    var uniqueIDExtended = new StringBuilder(uniqueID);
                    uniqueIDExtended.Append('|');
                    uniqueIDExtended.Append(FetchKeyTimeStamp(OomAppointmentItem));
                    uniqueID = uniqueIDExtended.ToString();
                }


                return uniqueID;
            }
        }
        /// <summary>
        /// Null when the global ID is missing or under 82 characters. Otherwise it parses the 16
        /// characters at offset 40 as a hexadecimal number and answers true only when that value is
        /// zero; non-hex characters there make ulong.Parse throw.
        /// </summary>
        public bool? HasThirdPartyID {
            get {
                var globalID = OomAppointmentItem.GlobalAppointmentID;

                if (string.IsNullOrEmpty(globalID) || globalID.Length < MinLengthGlobalID)
                    return null;

                return (ulong.Parse(globalID.Substring(40, 16), NumberStyles.HexNumber) == 0);
            }
        }
        /// <summary>
        /// Reads the sent-representing SMTP address property, turns it into a recipient through the
        /// session and wraps that recipient; any failure is logged and yields null. The recipient
        /// and the property accessor are released in finally whether or not the read worked.
        /// </summary>
        public OutlookEntity SentRepresenting {
            get {
                OutlookEntity sentRepresenting = null;
                Microsoft.Office.Interop.Outlook.PropertyAccessor pa = null;
                Microsoft.Office.Interop.Outlook.Recipient recip = null;

                try {
                    var email = MapiProperty.GetPropertyTagName(PidID.PidTagSentRepresentingSmtpAddress, PropType.PtypString);
                    pa = OomAppointmentItem.PropertyAccessor;
                    dynamic val = pa.GetProperty(email);
                    string emailstring = val;

                    var session = OomAppointmentItem.Application.Session;
                    recip = session.CreateRecipient(emailstring);

                    if (recip != null) {
                        sentRepresenting = OutlookModelTypeFactory.CreateOutlookEntity(recip, false);
                    }
                } catch (Exception ex) {

                    OfficeLogger.Error(ex);
                } finally {
                    if (recip != null) {
                        OfficeApplication.ReleaseComObject(recip);
                    }
                    if (pa != null) {
                        OfficeApplication.ReleaseComObject(pa);
                    }

                }
                return sentRepresenting;
            }
        }
        /// <summary>
        /// The factory computes this anew on each read, so IsEditable queries it every time it is
        /// read.
        /// </summary>
        public OutlookAppointmentPermissions Permissions {
            get {
                return OutlookModelTypeFactory.GetAppointmentRights(OomAppointmentItem);
            }
        }
        /// <summary>
        /// Reads the item's icon-index named property and tests its 0x2 bit. If reading fails, the
        /// index stays 0 and the answer is false. AppointmentItem_Write skips items for which this
        /// is true.
        /// </summary>
        public bool WasReceivedFromSomeoneElse {
            get {
                int iconIndex = 0;
                Microsoft.Office.Interop.Outlook.PropertyAccessor pa = null;
                try {
                    var email = MapiProperty.GetPropertyIdName("{00062002-0000-0000-C000-000000000046}", OUTSHARING.PidNameidprivate_IconIndex, PropType.PtypInteger);

                    pa = OomAppointmentItem.PropertyAccessor;
                    dynamic val = pa.GetProperty(email);
                    iconIndex = val;


                } catch (Exception ex) {

                    OfficeLogger.Error(ex);
                } finally {
                    if (pa != null) {
                        OfficeApplication.ReleaseComObject(pa);
                    }

                }
                return (iconIndex & 0x2) != 0;
            }
        }
        /// <summary>
        /// Reads a boolean named property of the item; on any failure the error is logged and false
        /// is returned.
        /// </summary>
        public bool WasSentToAttendees {
            get {
                bool wasSentTo = false;
                Microsoft.Office.Interop.Outlook.PropertyAccessor pa = null;
                try {
                    var email = MapiProperty.GetPropertyIdName("{00062002-0000-0000-C000-000000000046}", OUTSHARING.DispidFWasUpdated, PropType.PtypBoolean);

                    pa = OomAppointmentItem.PropertyAccessor;
                    dynamic val = pa.GetProperty(email);
                    wasSentTo = val;


                } catch (Exception ex) {

                    OfficeLogger.Error(ex);
                } finally {
                    if (pa != null) {
                        OfficeApplication.ReleaseComObject(pa);
                    }

                }
                return wasSentTo;
            }
        }
        /// <summary>
        /// Null when the parent is not a Folder. Otherwise the folder is wrapped with this item's
        /// CalendarID only long enough to read its owner, and the using block disposes the wrapper.
        /// </summary>
        public OutlookEntity CalendarOwner {
            get {
                var calendarOOM = OomAppointmentItem.Parent as Microsoft.Office.Interop.Outlook.Folder;
                if (calendarOOM == null) {
                    return null;
                }
                OutlookEntity calendarOwner = null;
                using (var calendar = new OutlookFolder(this.CalendarID, calendarOOM)) {
                    calendarOwner = calendar.Owner;
                }
                return calendarOwner;
            }
        }

        /// <summary>
        /// Null when the parent is not a MAPIFolder.
        /// </summary>
        public string CalendarName {
            get {
                var mapiFolder = OomAppointmentItem.Parent as Microsoft.Office.Interop.Outlook.MAPIFolder;
                return (mapiFolder == null) ? null : mapiFolder.Name;
            }
        }
        /// <summary>
        /// OutlookAppointment.IsVisible checks whether the appointment is visible
        /// </summary>
        public bool IsVisible() {
            // Gets the inspector's window handle through IOleWindow and asks Windows whether that
            // window is visible; false if the inspector lacks the interface or any call throws,
            // the error being logged.
            bool isVisible = false;
            try {
                Microsoft.Office.Interop.Outlook.Inspector oomInspector = OomAppointmentItem.GetInspector;
                if (oomInspector is IOleWindow iov) {
                    iov.GetWindow(out System.IntPtr handle);
                    isVisible = WinApi.IsWindowVisible(handle);
                }
                // The inspector is released whether or not it exposed a window.
                OfficeApplication.ReleaseComObject(oomInspector);
            } catch (Exception ex) {

                OfficeLogger.Error(ex);
            }
            return isVisible;
        }

        /// <summary>
        /// OutlookAppointment.SetFocus brings this appointment forward, focused
        /// </summary>
        public void SetFocus() {
            // Acts only when the inspector window is visible: the window is brought to the
            // foreground first, then given keyboard focus. Errors are logged, not thrown.
            try {
                Microsoft.Office.Interop.Outlook.Inspector oomInspector = OomAppointmentItem.GetInspector;
                if (oomInspector is IOleWindow iov) {
                    iov.GetWindow(out System.IntPtr handle);
                    if (WinApi.IsWindowVisible(handle)) {
                        var hWnd = new OutlookWindowRef(OutlookHandleType.InspectorWindow, handle);
                        WinApi.SetForegroundWindow(hWnd.Handle);
                        WinApi.SetFocus(hWnd.Handle);
                    }
                }
                OfficeApplication.ReleaseComObject(oomInspector);
            } catch (Exception ex) {

                OfficeLogger.Error(ex);
            }
        }

        /// <summary>
        /// Tests the olMeeting bit of MeetingStatus. Since olMeeting is 1, the received and
        /// cancelled statuses, whose values are odd, also count as meetings, while olNonMeeting (0)
        /// does not.
        /// </summary>
        public bool IsMeeting {
            get {
                return (OomAppointmentItem.MeetingStatus & Microsoft.Office.Interop.Outlook.OlMeetingStatus.olMeeting) == Microsoft.Office.Interop.Outlook.OlMeetingStatus.olMeeting;
            }
        }
        /// <summary>
        /// Unlike IsMeeting this compares for equality, so only the two cancelled statuses qualify.
        /// </summary>
        public bool IsCancelled {
            get {
                return (OomAppointmentItem.MeetingStatus == Microsoft.Office.Interop.Outlook.OlMeetingStatus.olMeetingCanceled ||
                        OomAppointmentItem.MeetingStatus == Microsoft.Office.Interop.Outlook.OlMeetingStatus.olMeetingReceivedAndCanceled);
            }
        }
        /// <summary>
        /// Evaluates Permissions up to twice, each time a fresh factory call; either the modify
        /// right or the Modify access flag is enough.
        /// </summary>
        public bool IsEditable {
            get { return Permissions.CanBeModified || Permissions.Access.HasFlag(OutlookAccessFlags.Modify); }
        }
        public Microsoft.Office.Interop.Outlook.OlMeetingStatus MeetingStatus {
            get {
                return OomAppointmentItem.MeetingStatus;
            }
            set {
                OomAppointmentItem.MeetingStatus = value;
            }
        }
        /// <summary>
        /// True when no item is wrapped or Outlook reports internal version 0; UniqueID returns
        /// null in that case.
        /// </summary>
        public bool IsUnsaved {
            get {
                return ((OomAppointmentItem == null) || (OomAppointmentItem.OutlookInternalVersion == 0));
            }
        }
        public OutlookAppointmentRecurrence Recurrence {
            get { return _recurrence; }
        }
        /// <summary>
        /// True when the live RecurrenceState maps to a different value from the one cached by the
        /// constructor or the last SyncRecurrence call.
        /// </summary>
        public bool HasRecurrenceBeenModified {
            get { return !(DetermineCurrentRecurrence() == _recurrence); }
        }
        /// <summary>
        /// Null once the item has been released, and for items that are neither occurrences nor
        /// exceptions.
        /// </summary>
        public string KeyTimeStamp {
            get { return FetchKeyTimeStamp(OutlookModelObject as Microsoft.Office.Interop.Outlook.AppointmentItem); }
        }
        /// <summary>
        /// Only wrappers whose cached recurrence is Instance have a series. The new wrapper reuses
        /// this item's store ID and entry ID as its key and is built on the item's parent.
        /// </summary>
        public OutlookAppointment Series {
            get {
                if (_recurrence != OutlookAppointmentRecurrence.Instance) {
                    return null;
                }
                var seriesKey = new OutlookObjKey(this.Key.StoreID, this.Key.EntryID);
                return new OutlookAppointment(seriesKey, OomAppointmentItem.Parent);
            }
        }
        /// <summary>
        /// When true, DoCleanup skips the forced garbage collection after releasing the COM item.
        /// </summary>
        public bool DisableGarbageCollectOnDispose { get; set; }

        public OutlookAppointmentEventType HookedEvents {
            get { return _hookedEvents; }
            private set {
                // Each event is hooked on the COM item when it joins the set and unhooked when it
                // leaves it, so no handler is ever attached twice.
                var events = OomAppointmentItem as Microsoft.Office.Interop.Outlook.ItemEvents_10_Event;
                // When the item is null or not an event source, nothing is attached and the set
                // becomes Unknown, so the next assignment diffs from there.
                if (events != null) {
                    // Example: attached Write|Close and new value Write|Delete give added Delete
                    // and removed Close, while Write stays attached.
                    var added = value & ~_hookedEvents;
                    var removed = _hookedEvents & ~value;
                    if (added.HasFlag(OutlookAppointmentEventType.Delete)) events.BeforeDelete += AppointmentItem_Delete;
                    if (removed.HasFlag(OutlookAppointmentEventType.Delete)) events.BeforeDelete -= AppointmentItem_Delete;
                    if (added.HasFlag(OutlookAppointmentEventType.Write)) events.Write += AppointmentItem_Write;
                    if (removed.HasFlag(OutlookAppointmentEventType.Write)) events.Write -= AppointmentItem_Write;
                    if (added.HasFlag(OutlookAppointmentEventType.Send)) events.Send += AppointmentItem_Send;
                    if (removed.HasFlag(OutlookAppointmentEventType.Send)) events.Send -= AppointmentItem_Send;
                    if (added.HasFlag(OutlookAppointmentEventType.Close)) events.Close += AppointmentItem_Close;
                    if (removed.HasFlag(OutlookAppointmentEventType.Close)) events.Close -= AppointmentItem_Close;
                }
                _hookedEvents = events != null ? value : OutlookAppointmentEventType.Unknown;
            }
        }
        /// <summary>
        /// Zero when the inspector does not expose IOleWindow or any call fails; the failure is
        /// logged.
        /// </summary>
        public IntPtr InspectorHandle {
            get {
                IntPtr handle = IntPtr.Zero;
                try {
                    Microsoft.Office.Interop.Outlook.Inspector oomInspector = OomAppointmentItem.GetInspector;
                    IOleWindow iov = oomInspector as IOleWindow;
                    if (iov != null) {
                        iov.GetWindow(out handle);
                    }
                    OfficeApplication.ReleaseComObject(oomInspector);
                } catch (Exception ex) {

                    OfficeLogger.Error(ex);
                    handle = IntPtr.Zero;
                }
                return handle;
            }
        }
        /// <summary>
        /// Tri-state result. Null when the recipient stays unresolved even after Resolve or has no
        /// address entry, and Attendees then skips it; true for an Outlook distribution list; false
        /// otherwise. The address entry is released once its type has been read.
        /// </summary>
        private static bool? MustRecipientBeExpanded(Microsoft.Office.Interop.Outlook.Recipient recipient) {
            if (!recipient.Resolved) {
                recipient.Resolve();
            }
            if (!recipient.Resolved) {
                return null;
            }

            var addressEntry = recipient.AddressEntry;
            if (addressEntry == null) {
                return null;
            }

            bool retval = addressEntry.AddressEntryUserType == Microsoft.Office.Interop.Outlook.OlAddressEntryUserType.olOutlookDistributionListAddressEntry;
            OfficeApplication.ReleaseComObject(addressEntry);

            return retval;
        }
        /// <summary>
        /// Maps the item's RecurrenceState onto the wrapper's enum; any state not listed, such as a
        /// non-recurring item, gives NonRecurring.
        /// </summary>
        private OutlookAppointmentRecurrence DetermineCurrentRecurrence() {
            var paramRecurrence = OutlookAppointmentRecurrence.NonRecurring;
            switch (OomAppointmentItem.RecurrenceState) {
                case Microsoft.Office.Interop.Outlook.OlRecurrenceState.olApptMaster:
                    paramRecurrence = OutlookAppointmentRecurrence.Series;
                    break;
                case Microsoft.Office.Interop.Outlook.OlRecurrenceState.olApptOccurrence:
                    paramRecurrence = OutlookAppointmentRecurrence.Instance;
                    break;
                case Microsoft.Office.Interop.Outlook.OlRecurrenceState.olApptException:
                    paramRecurrence = OutlookAppointmentRecurrence.Exception;
                    break;
            }
            return paramRecurrence;
        }
        /// <summary>
        /// Assigns the field directly rather than through OutlookModelObject, so no COM events are
        /// attached until HookEvents or UncaughtCloseEventHandler is used. Recurrence is cached
        /// from the item here, so the item must be non-null.
        /// </summary>
        public OutlookAppointment(OutlookObjKey key, Microsoft.Office.Interop.Outlook.AppointmentItem oomAppointmentItem) : base(key) {
            OomAppointmentItem = oomAppointmentItem;
            _hookedEvents = OutlookAppointmentEventType.Unknown;
            SinkSettings = (EventSinkSettings)0;
            SyncRecurrence();
            HasSidebarAttached = false;
            this._isSetEndOfAction = false;
            this._onProcessOutlookAppointmentAction = OutlookAppointmentAction.Unknown;
        }
        /// <summary>
        /// Call after the item's recurrence changes, so UniqueID, Series and
        /// HasRecurrenceBeenModified see the new state.
        /// </summary>
        public void SyncRecurrence() {
            _recurrence = DetermineCurrentRecurrence();
        }
        private void OnAppointmentChanged(OutlookAppointmentEventArgs args) {
            if (ChangeHandler != null) {
                ChangeHandler(this, args);
            }
        }
        /// <summary>
        /// The attached set is the requested set plus Close while an uncaught-close handler exists.
        /// For example, requesting Write with a handler set attaches Write|Close, yet ReportEvent
        /// still reports only Write.
        /// </summary>
        void SyncHookedEvents() {
            var requested = _hookedEventsRequested;
            if (_uncaughtCloseEventHandler != null) {
                requested |= OutlookAppointmentEventType.Close;
            }
            HookedEvents = requested;
        }
        /// <summary>
        /// Replaces the requested set rather than adding to it, and does nothing when no item is
        /// wrapped.
        /// </summary>
        public void HookEvents(OutlookAppointmentEventType eventsToHook) {
            if (OomAppointmentItem == null)
                return;
            _hookedEventsRequested = eventsToHook;
            SyncHookedEvents();
        }
        /// <summary>
        /// Asks the inspector's command bars whether the ribbon control is visible; returns Unknown
        /// when any step throws, after logging the error.
        /// </summary>
        public OutlookAppointment.MsoVisibleStatus MsoVisible(string msoId) {
            OutlookAppointment.MsoVisibleStatus result = OutlookAppointment.MsoVisibleStatus.Unknown;
            try {

                result = OomAppointmentItem.GetInspector.CommandBars.GetVisibleMso(msoId) ? (OutlookAppointment.MsoVisibleStatus)OutlookAppointment.MsoVisibleStatus.Visible : (OutlookAppointment.MsoVisibleStatus)OutlookAppointment.MsoVisibleStatus.NotVisible;
            } catch (Exception ex) {

                OfficeLogger.Error(ex);
            }
            return result;
        }

        /// <summary>
        /// Same pattern as MsoVisible for the enabled state; returns Unknown on any failure.
        /// </summary>
        public OutlookAppointment.MsoEnabledStatus MsoEnabled(string msoId) {
            OutlookAppointment.MsoEnabledStatus result = OutlookAppointment.MsoEnabledStatus.Unknown;
            try {

                result = OomAppointmentItem.GetInspector.CommandBars.GetEnabledMso(msoId) ? MsoEnabledStatus.Enabled : MsoEnabledStatus.Disabled;
            } catch (Exception ex) {

                OfficeLogger.Error(ex);
            }
            return result;
        }
        /// <summary>
        /// Runs the ribbon command in the item's inspector; failures are logged and swallowed, so
        /// callers cannot tell whether the command ran.
        /// </summary>
        public void MsoExecute(string msoId) {

            try {


                OomAppointmentItem.GetInspector.CommandBars.ExecuteMso(msoId);

            } catch (Exception ex) {

                OfficeLogger.Error(ex);
            }
        }

        /// <summary>
        /// Writes data into the item only when the item is saved and CompareWithOomAppointment
        /// reports a difference. Returns true only if fields were written, and noteAdded stays
        /// false whenever it returns false. The item itself is not saved here.
        /// </summary>
        public bool PopulateFields(IAppointmentData data, out bool noteAdded) {
            noteAdded = false;

            var appointmentItem = OomAppointmentItem;
            if (!appointmentItem.Saved) {
                return false; // not saved appointments are out of context
            }

            if (OutlookBulkData.CompareWithOomAppointment(appointmentItem, data) == 0) {
                // nothing to update, so no actual fields changed
                return false;
            }

            OutlookBulkData.PopulateOomAppointment(appointmentItem, data, out noteAdded);

            return true;
        }
        /// <summary>
        /// Marks the action as Save while the COM save runs, so a Close event fired during it
        /// reports end of action as Close; the previous action is restored even if saving throws.
        /// </summary>
        public void Save() {
            var oldOnProcessOutlookAppointmentAction = _onProcessOutlookAppointmentAction;
            _onProcessOutlookAppointmentAction = OutlookAppointmentAction.Save;
            try {
                OomAppointmentItem.Save();
            } finally {
                _onProcessOutlookAppointmentAction = oldOnProcessOutlookAppointmentAction;
            }
        }
        /// <summary>
        /// Goes through the inspector's FileSave command instead of the object model, so the
        /// current action is not set and errors are only logged.
        /// </summary>
        public void SaveUsingMso() {
            MsoExecute(MsoFileSave);
        }
        /// <summary>
        /// Active Inspector doesn't sync with IsModified bit on an appointment because of some caching.
        /// This is a hack to force a sync.
        /// </summary>
        public void MarkAsModified() {
            // Does nothing when the item already reports being modified. Writing an empty subject
            // and then the old one leaves the text unchanged but marks the item dirty.
            if (IsModified) return;

            var appointmentItem = this.OomAppointmentItem;

            var subject = appointmentItem.Subject;
            appointmentItem.Subject = "";
            appointmentItem.Subject = subject;
        }
        /// <summary>
        /// OutlookAppointment.ReportEvent sends an event to the subscribed event handlers
        /// </summary>
        public bool ReportEvent(OutlookAppointmentEventType eventType, bool canBeCancelled) {
            OutlookAppointmentEventArgs args = null;
            // Only events in the requested set reach ChangeHandler. Returns whether a subscriber
            // marked the event processed, and false when the event was not requested or no one
            // handled it.
            if (_hookedEventsRequested.HasFlag(eventType)) {
                args = new OutlookAppointmentEventArgs(this, eventType, canBeCancelled);
            }

            if (args == null) {
                return false;
            }

            OnAppointmentChanged(args);

            return args.EventHasBeenProcessed;
        }
        void FireEndOfAction(OutlookAppointmentEventType eventType)
        {
            OnEndOfAction?.Invoke(this, new OutlookAppointmentOnEndOfActionEventArgs(this, eventType));
        }
        /// <summary>
        /// Only the first call assigns, and it replaces any subscribers added to OnEndOfAction
        /// before it; every later call is ignored, even if the first one passed null.
        /// </summary>
        public void SetOnEndOfActionEventHandler(EventHandler<OutlookAppointmentOnEndOfActionEventArgs> onEndOfActionEventHandler)
        {
            if (!this._isSetEndOfAction)
            {
                this.OnEndOfAction = onEndOfActionEventHandler;
            }
            this._isSetEndOfAction = true;
        }
        /// <summary>
        /// Reports Delete during a Delete action and Close for everything else, including Send,
        /// Save and no action.
        /// </summary>
        void FireEndOfActionOnCloseEvent()
        {
            if (_onProcessOutlookAppointmentAction == OutlookAppointmentAction.Send)
            {
                FireEndOfAction(OutlookAppointmentEventType.Close);
            }
            else if (_onProcessOutlookAppointmentAction == OutlookAppointmentAction.Delete)
            {
                FireEndOfAction(OutlookAppointmentEventType.Delete);
            }
            else if (_onProcessOutlookAppointmentAction == OutlookAppointmentAction.Save)
            {
                FireEndOfAction(OutlookAppointmentEventType.Close);
            }
            else
            {
                FireEndOfAction(OutlookAppointmentEventType.Close);
            }
        }
        /// <summary>
        /// Marks the meeting cancelled, saves it, sends it and then deletes the local item, all
        /// under the Delete action so Close events report Delete. A failure in Save or Send
        /// propagates; a failure in Delete is logged at debug level and swallowed, after the
        /// cancellation has already been sent.
        /// </summary>
        public void Cancel() {
            var oldOnProcessOutlookAppointmentAction = _onProcessOutlookAppointmentAction;
            _onProcessOutlookAppointmentAction = OutlookAppointmentAction.Delete;
            try {
                Microsoft.Office.Interop.Outlook.AppointmentItem appt = OomAppointmentItem;

                appt.MeetingStatus = Microsoft.Office.Interop.Outlook.OlMeetingStatus.olMeetingCanceled;
                appt.Save();
                appt.Send();
                try {
                    appt.Delete();
                } catch (Exception ex) {
                    OfficeLogger.Debug("Exception while calling delete: ", ex);
                }
            } finally {
                _onProcessOutlookAppointmentAction = oldOnProcessOutlookAppointmentAction;
            }
        }
        /// <summary>
        /// Runs under the Delete action so a Close raised by the deletion reports end of action as
        /// Delete.
        /// </summary>
        public void Delete() {
            var oldOnProcessOutlookAppointmentAction = _onProcessOutlookAppointmentAction;
            _onProcessOutlookAppointmentAction = OutlookAppointmentAction.Delete;
            try {
                OomAppointmentItem.Delete();
            } finally {
                _onProcessOutlookAppointmentAction = oldOnProcessOutlookAppointmentAction;
            }
        }
        /// <summary>
        /// Runs under the Send action; a Close raised meanwhile still reports end of action as
        /// Close.
        /// </summary>
        public void Send() {
            var oldOnProcessOutlookAppointmentAction = _onProcessOutlookAppointmentAction;
            _onProcessOutlookAppointmentAction = OutlookAppointmentAction.Send;
            try {
                OomAppointmentItem.Send();
            } finally {
                _onProcessOutlookAppointmentAction = oldOnProcessOutlookAppointmentAction;
            }
        }
        /// <summary>
        /// Clean up, call after .Close(), or .Send(), to prepare OutlookAppointment for garbage collection
        /// </summary>
        public void Close() {
            // Calls the uncaught-close handler up front, because the Close event raised below is
            // captured and does not call it.
            if (_uncaughtCloseEventHandler != null) {
                _uncaughtCloseEventHandler(this, EventArgs.Empty);
            }
            // Replaces SinkSettings for the close, so the Close event counts as captured and is
            // neither reported to ChangeHandler nor cancelled. Disposing the sink restores the
            // previous settings before Dispose runs.
            using (var eventSink = new EventSink(this)) {
                eventSink.Enable(EventSinkSettings.CaptureUserClose | EventSinkSettings.CaptureUncaughtClose);
                // The _AppointmentItem interface is used because on AppointmentItem the method and
                // the event share the name Close; olDiscard closes without saving.
                Microsoft.Office.Interop.Outlook._AppointmentItem appt = OomAppointmentItem;
                appt?.Close(Microsoft.Office.Interop.Outlook.OlInspectorClose.olDiscard); // no prompt to save for lowered, forthwith jettisoned inspector
            }
            Dispose();
        }
        /// <summary>
        /// Ignored when a sink captures user deletes or the item is not editable. Otherwise the
        /// delete is reported as cancellable, and Outlook's delete is cancelled only when a
        /// subscriber marked it processed.
        /// </summary>
        void AppointmentItem_Delete(object item, ref bool cancel) {
            if (SinkSettings.HasFlag(EventSinkSettings.CaptureUserDelete)) return;

            if (!IsEditable) return;

            if (!ReportEvent(OutlookAppointmentEventType.Delete, true)) {
                return;
            }

            cancel = true;

        }
        /// <summary>
        /// Ignored for items that are not editable or were received from someone else, and when
        /// Write is not requested. If a sink captures writes and NotifyWriteIfCaptured is set, only
        /// the first write is reported, as not cancellable, because HasNotifiedCapturedWrite then
        /// blocks repeats until the sink restores the old settings. An uncaptured write is reported
        /// as cancellable and always cancelled, whatever the subscriber answers.
        /// </summary>
        void AppointmentItem_Write(ref bool cancel) {
            if (!IsEditable) return;
            if (WasReceivedFromSomeoneElse) return;
            bool notify = false;
            bool promptUser = false;
            if (_hookedEventsRequested.HasFlag(OutlookAppointmentEventType.Write)) {
                if (SinkSettings.HasFlag(EventSinkSettings.CaptureUserWrite)) {
                    if (SinkSettings.HasFlag(EventSinkSettings.NotifyWriteIfCaptured) && !SinkSettings.HasFlag(EventSinkSettings.HasNotifiedCapturedWrite)) {
                        notify = true;
                        SinkSettings |= EventSinkSettings.HasNotifiedCapturedWrite;
                    }
                } else {
                    // notify is false at this point, but the logic above and below are a bit tricky, so
                    // the following is for readability and boost maintainability.
                    notify = true;
                    promptUser = true;
                }
            }
            if (notify) {
                ReportEvent(OutlookAppointmentEventType.Write, promptUser);
                if (promptUser) cancel = true;
            }
        }
        void AppointmentItem_Send(ref bool cancel) {

            if (SinkSettings.HasFlag(EventSinkSettings.CaptureUserSend)) return;

            if (!IsEditable) return;

            if (!ReportEvent(OutlookAppointmentEventType.Send, true)) {
                return;
            }

            cancel = true;

        }
        /// <summary>
        /// A requested Close that is not captured is reported as cancellable and cancelled; a
        /// captured one is reported only under NotifyCloseIfCaptured and is not cancelled. A
        /// reported, uncancelled close fires OnEndOfAction and, unless CaptureUncaughtClose is set,
        /// the uncaught-close handler. An unreported close fires OnEndOfAction only when no sidebar
        /// is attached.
        /// </summary>
        void AppointmentItem_Close(ref bool cancel) {
            bool notify = false;
            bool promptUser = false;
            if (_hookedEventsRequested.HasFlag(OutlookAppointmentEventType.Close)) {
                if (SinkSettings.HasFlag(EventSinkSettings.CaptureUserClose)) {
                    if (SinkSettings.HasFlag(EventSinkSettings.NotifyCloseIfCaptured)) {
                        notify = true;
                    }
                } else {
                    // notify is false at this point, but the logic above and below are a bit tricky, so
                    // the following is for readability and boost maintainability.
                    notify = true;
                    promptUser = true;
                }
            }

            if (notify) {
                ReportEvent(OutlookAppointmentEventType.Close, promptUser);
                if (promptUser) {
                    cancel = true;
                } else {
                    FireEndOfActionOnCloseEvent();
                }
                if (!SinkSettings.HasFlag(EventSinkSettings.CaptureUncaughtClose) && !promptUser) {
                    if (_uncaughtCloseEventHandler != null) {
                        _uncaughtCloseEventHandler(this, EventArgs.Empty);
                    }
                }
            } else if (!HasSidebarAttached) {
                FireEndOfActionOnCloseEvent();
            }

        }
        /// <summary>
        /// Returns null if keyTimeStamp does not match TimeStampFormat. Non-deleted exceptions are
        /// searched first by original date, so a changed occurrence comes back as its exception
        /// item; otherwise GetOccurrence is asked for that date. COM failures are logged at debug
        /// level and return whatever was found so far, possibly null.
        /// </summary>
        public static Microsoft.Office.Interop.Outlook.AppointmentItem FetchOccurrence(Microsoft.Office.Interop.Outlook.AppointmentItem oomSeriesItem, string keyTimeStamp) {
            if (!DateTime.TryParseExact(keyTimeStamp, TimeStampFormat, DateTimeFormatInfo.InvariantInfo, DateTimeStyles.None, out DateTime tsDateTime)) {
                return null;
            }
            Microsoft.Office.Interop.Outlook.AppointmentItem retval = null;
            Microsoft.Office.Interop.Outlook.RecurrencePattern recPatt = null;
            try {
                recPatt = oomSeriesItem.GetRecurrencePattern();

                foreach (Microsoft.Office.Interop.Outlook.Exception exception in recPatt.Exceptions) {
                    if (!exception.Deleted) {
                        if (exception.OriginalDate.Equals(tsDateTime)) {
                            retval = exception.AppointmentItem;
                        }
                    }
                    // Each exception object is released as soon as it has been checked; the
                    // appointment taken from it is a separate reference kept for the caller.
                    OfficeApplication.ReleaseComObject(exception);
                    if (retval != null) break;
                }
                if (retval == null) {
                    retval = recPatt.GetOccurrence(tsDateTime);
                }
            } catch (System.Runtime.InteropServices.COMException comEx) {
                OfficeLogger.Debug(comEx);
            } finally {
                if (recPatt != null) {
                    OfficeApplication.ReleaseComObject(recPatt);
                }
            }
            return retval;
        }

        /// <summary>
        /// Occurrences use their Start, and exceptions use the original-date named property. Other
        /// recurrence states, a null item or a failed property read give null.
        /// </summary>
        public static string FetchKeyTimeStamp(Microsoft.Office.Interop.Outlook.AppointmentItem oomAppointment) {
            if (oomAppointment == null) return null;
            DateTime? instanceDate;
            instanceDate = null;

            Microsoft.Office.Interop.Outlook.OlRecurrenceState recurrenceState = oomAppointment.RecurrenceState;
            if (recurrenceState == Microsoft.Office.Interop.Outlook.OlRecurrenceState.olApptOccurrence) {
                instanceDate = oomAppointment.Start;

            } else if (recurrenceState == Microsoft.Office.Interop.Outlook.OlRecurrenceState.olApptException) {

                Microsoft.Office.Interop.Outlook.PropertyAccessor pa = null;
                try {
                    var origDate = MapiProperty.GetPropertyIdName("{00062002-0000-0000-C000-000000000046}", OUTSHARING.PidNameidprivate_OrigDate, PropType.PtypTime);

                    pa = oomAppointment.PropertyAccessor;
                    instanceDate = pa.GetProperty(origDate);

                } catch (Exception ex) {

                    OfficeLogger.Error(ex);
                } finally {
                    if (pa != null) {
                        OfficeApplication.ReleaseComObject(pa);
                    }
                }
            }
            return (instanceDate.HasValue) ? instanceDate.Value.ToString(TimeStampFormat) : null;

        }
        /// <summary>
        /// Maps the four wrapper statuses to Outlook's; any other value, such as None, throws
        /// ArgumentException.
        /// </summary>
        public static Microsoft.Office.Interop.Outlook.OlBusyStatus ConvertBusyStatus(OutlookAppointmentBusyStatus busyStatus) {
            switch (busyStatus) {
                case OutlookAppointmentBusyStatus.Free:
                    return Microsoft.Office.Interop.Outlook.OlBusyStatus.olFree;
                case OutlookAppointmentBusyStatus.Tentative:
                    return Microsoft.Office.Interop.Outlook.OlBusyStatus.olTentative;
                case OutlookAppointmentBusyStatus.Busy:
                    return Microsoft.Office.Interop.Outlook.OlBusyStatus.olBusy;
                case OutlookAppointmentBusyStatus.OutOfOffice:
                    return Microsoft.Office.Interop.Outlook.OlBusyStatus.olOutOfOffice;
                default:
                    throw new ArgumentException("Invalid conversion of OutlookAppointmentBusyStatus");
            }
        }
        /// <summary>
        /// The reverse mapping is lenient: any Outlook status outside the four gives None instead
        /// of throwing.
        /// </summary>
        public static OutlookAppointmentBusyStatus ConvertBusyStatus(Microsoft.Office.Interop.Outlook.OlBusyStatus busyStatus) {
            switch (busyStatus) {
                case Microsoft.Office.Interop.Outlook.OlBusyStatus.olFree:
                    return OutlookAppointmentBusyStatus.Free;
                case Microsoft.Office.Interop.Outlook.OlBusyStatus.olTentative:
                    return OutlookAppointmentBusyStatus.Tentative;
                case Microsoft.Office.Interop.Outlook.OlBusyStatus.olBusy:
                    return OutlookAppointmentBusyStatus.Busy;
                case Microsoft.Office.Interop.Outlook.OlBusyStatus.olOutOfOffice:
                    return OutlookAppointmentBusyStatus.OutOfOffice;
                default:
                    return OutlookAppointmentBusyStatus.None;
            }
        }
        /// <summary>
        /// Resets HookedEvents to Unknown before releasing the item, so handlers are detached from
        /// the COM object first. A COMException is logged as a warning and leaves the field as it
        /// was. Unless DisableGarbageCollectOnDispose is set, a full collection is then forced,
        /// even after such a failure.
        /// </summary>
        protected override void DoCleanup() {
            if (OomAppointmentItem == null) return;
            try {
                HookedEvents = OutlookAppointmentEventType.Unknown;
                OfficeApplication.ReleaseComObject(OomAppointmentItem);
                OomAppointmentItem = null;
            } catch (System.Runtime.InteropServices.COMException comEx) {

                OfficeLogger.Warn(comEx);
            };
            if (!DisableGarbageCollectOnDispose) {
                GC.Collect();
            }
        }
        /// <summary>
        /// Flag values stored in SinkSettings. EventSink.Enable replaces the whole set, so any flag
        /// not passed is off while the sink is active. The capture bits make the matching handler
        /// skip reporting or report without cancelling. The Notify bits still let captured writes
        /// and closes through, and the Write handler sets HasNotifiedCapturedWrite itself.
        /// </summary>
        [Flags]
        public enum EventSinkSettings {
            None = 0,
            CaptureUserDelete = 0x0040,
            CaptureUserWrite = 0x0080,
            CaptureUserSend = 0x0100,
            CaptureUserClose = 0x0200,
            CaptureUserAll = CaptureUserDelete | CaptureUserWrite | CaptureUserSend | CaptureUserClose,
            NotifyWriteIfCaptured = 0x0800,
            HasNotifiedCapturedWrite = 0x1000,
            NotifyCloseIfCaptured = 0x2000,
            CaptureUncaughtClose = 0x00020000,
            /// <summary>A meeting being cancelled sends its cancellation and closes: the sink takes both.</summary>
            MeetingCanceled = CaptureUserSend | CaptureUserClose,
            // The names the Outlook pane (019) gives them: its own action's events reported as
            // the user's (nothing captured), its send captured, no alert for a close not handled.
            ReportEvents = None,
            Send = CaptureUserSend,
            DisableItemNotHandledAlert = CaptureUncaughtClose,
        }
        /// <summary>
        /// Recorded in _onProcessOutlookAppointmentAction during Save, Send, Cancel and Delete;
        /// Unknown otherwise.
        /// </summary>
        private enum OutlookAppointmentAction {
            Unknown,
            Send,
            Save,
            Delete
        }

        /// <summary>
        /// Scoped switch of an appointment's SinkSettings: Enable saves the current flags and
        /// installs new ones, and Dispose puts the saved flags back, as the using block in Close
        /// does. It keeps a single saved value, so calling Enable twice before Dispose restores the
        /// first call's flags rather than the originals.
        /// </summary>
        public class EventSink : IDisposable {

            private readonly OutlookAppointment _subjectAppointment;

            private EventSinkSettings? _prevSinkSettings;
            public EventSink(OutlookAppointment subjectAppointment) {
                _subjectAppointment = subjectAppointment;
            }

            /// <summary>
            /// The default captures all four user events. Throws when the sink was built without an
            /// appointment.
            /// </summary>
            public void Enable(EventSinkSettings settings = EventSinkSettings.CaptureUserAll) {
                if (_subjectAppointment == null) {
                    throw new NullReferenceException("Enable method not meant to be called on a null appointment");
                }

                _prevSinkSettings = _subjectAppointment.SinkSettings;
                _subjectAppointment.SinkSettings = settings;
            }
            /// <summary>
            /// Acts on the given appointment instead of the stored one and does not check it for
            /// null; the saved flags are shared with the other overloads.
            /// </summary>
            public void Enable(OutlookAppointment subjectAppointment, EventSinkSettings settings = EventSinkSettings.CaptureUserAll) {
                _prevSinkSettings = subjectAppointment.SinkSettings;
                subjectAppointment.SinkSettings = settings;
            }
            /// <summary>
            /// Restores the flags only if Enable ran. It throws for a sink built without an
            /// appointment, and such a sink is undone with Dispose(appointment) instead.
            /// </summary>
            public void Dispose() {
                if (_subjectAppointment == null) {
                    throw new NullReferenceException("Dispose method not meant to be called on a null appointment");
                }

                if (_prevSinkSettings != null) {
                    _subjectAppointment.SinkSettings = _prevSinkSettings.Value;
                }
            }
            /// <summary>
            /// Restores the saved flags onto the given appointment, not onto the stored one.
            /// </summary>
            public void Dispose(OutlookAppointment subjectAppointment) {
                if (_prevSinkSettings != null) {
                    subjectAppointment.SinkSettings = _prevSinkSettings.Value;
                }
            }
        }
    }
}
