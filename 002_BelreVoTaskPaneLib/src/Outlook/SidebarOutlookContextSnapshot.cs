/*
 * Captures an Outlook item key, a window reference and a requested action so the action can be
 * carried out later. A CalendarSubscription sub-action forces the "report" parameter to
 * "Calendar". ProcessSnapshotAction runs the action once: only the Delete sub-action does
 * anything. That action deletes an appointment or cancels a meeting on the dispatcher at idle
 * priority.
 */
namespace BelreVo.TaskPane.Lib.Outlook
{
    using System;
    using System.Collections.Specialized;
    using System.Windows.Threading;

    using BelreVo.Utilities.Office;
    using BelreVo.Utilities.Office.Outlook;

    public class SidebarOutlookContextSnapshot
    {
        private readonly OutlookObjKey _objKey;
        private readonly OutlookWindowRef _windowRef;
        private readonly string _actionId;
        private readonly string _actionSubId;
        private readonly NameValueCollection _actionParameters;
        private bool _actionHasBeenProcessed;

        public OutlookObjKey ObjKey => _objKey;

        public OutlookWindowRef WindowRef => _windowRef;

        public string ActionId => _actionId;

        public string ActionSubId => _actionSubId;

        public NameValueCollection ActionParameters => _actionParameters;

        public bool ActionHasBeenProcessed
        {
            get => _actionHasBeenProcessed;
            set => _actionHasBeenProcessed = value;
        }

        /// <summary>
        /// Public name of a parameter key; nothing in this class reads it.
        /// </summary>
        public static String jsonParam = "jsonParam";

        public SidebarOutlookContextSnapshot(
            OutlookObjKey objKey, OutlookWindowRef windowRef, string actionId, string actionSubId = null,
            NameValueCollection actionParameters = null)
        {
            _objKey = objKey;
            _windowRef = windowRef;
            _actionId = actionId;
            _actionSubId = actionSubId;
            _actionParameters = actionParameters;

            // Creates the parameter collection when absent and forces "report" to "Calendar".
            if (actionSubId == "CalendarSubscription")
            {
                // Initializes and Explicitly populates the report Name Value
                if (_actionParameters == null)
                {
                    _actionParameters = new NameValueCollection(1);
                }

                if (_actionParameters["report"] == null)
                {
                    // Name does not exist
                    _actionParameters.Add("report", "Calendar");
                }
                else
                {
                    // Setting through the indexer replaces every existing value for the key with
                    // the single value.
                    _actionParameters["report"] = "Calendar";
                }
            }
        }

        /// <summary>
        /// Deep-copies the key, window reference and parameters; rhs.WindowRef must be non-null,
        /// and ActionHasBeenProcessed is not copied, so the copy starts unprocessed.
        /// </summary>
        public SidebarOutlookContextSnapshot(SidebarOutlookContextSnapshot rhs)
        {
            _objKey = rhs.ObjKey != null ? new OutlookObjKey(rhs.ObjKey) : null;
            _windowRef = new OutlookWindowRef(rhs.WindowRef.Type, rhs.WindowRef.Handle);
            _actionId = rhs.ActionId;
            _actionSubId = rhs.ActionSubId;
            _actionParameters = rhs.ActionParameters != null ? new NameValueCollection(rhs.ActionParameters) : null;
        }

        public static void ProcessDeleteAction(SidebarOutlookContextSnapshot contextSnapshot)
        {
            // Marked before the fetch, so a missing or non-appointment item still counts as
            // processed.
            contextSnapshot.ActionHasBeenProcessed = true;
            var obj = Globals.OutlookApplication.FetchObject(contextSnapshot.ObjKey);
            if (obj == null)
            {
                return;
            }

            var appointment = obj as OutlookAppointment;
            if (appointment == null)
            {
                // Items that are not appointments are disposed here because nothing else takes
                // them.
                obj.Dispose();
                return;
            }

            // The work is queued at ApplicationIdle priority, so this method returns before the
            // item is deleted or cancelled.
            SidebarUtilities.InvokeOnDispatcher(() =>
            {
                using (var sink = new OutlookAppointment.EventSink(appointment))
                {
                    var sinkSettings = OutlookAppointment.EventSinkSettings.None;
                    var appointmentIsMeetingNow = appointment.IsMeeting;

                    // A meeting that has already ended gets no sink settings but is still sent
                    // CancelMeeting.
                    if (appointmentIsMeetingNow && appointment.EndTimeUTC >= DateTime.UtcNow)
                    {
                        sinkSettings = OutlookAppointment.EventSinkSettings.MeetingCanceled;
                    }

                    sink.Enable(sinkSettings);
                    appointment.MsoExecute(appointmentIsMeetingNow ? "CancelMeeting" : "Delete");
                }

                // Disposed only after the using block has disposed the sink that wraps it.
                appointment.Dispose();
            }, DispatcherPriority.ApplicationIdle);
        }

        public static void ProcessSnapshotAction(SidebarOutlookContextSnapshot contextSnapshot)
        {
            // Guards against running the same snapshot's action twice.
            if (contextSnapshot.ActionHasBeenProcessed)
            {
                return;
            }

            if (string.IsNullOrWhiteSpace(contextSnapshot.ActionSubId))
            {
                return;
            }

            // Exact ordinal match with the Delete enum name; any other sub-id does nothing.
            if (string.CompareOrdinal(contextSnapshot.ActionSubId,
                    OutlookAppointmentEventType.Delete.ToString()) == 0)
            {
                ProcessDeleteAction(contextSnapshot);
            }
        }
    }
}
