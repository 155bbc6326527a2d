/*
 * Watches Outlook appointments through explorer selection, inspector activation and closing, and
 * before-delete events, keeping one monitor entry per appointment with research data and informing
 * the sidebar through COI events. Callers share one static instance through GetInstance and
 * release it with Dispose; Start hooks the events, and the last matching Dispose calls Stop. When
 * an inspector opens, the service posts an appointment snapshot and, for research meetings, a
 * "Sidebar.ShowAndAction" request. A delete of an appointment that is neither displayed nor in an
 * action instead shows the appointment, with a pending request telling the next inspector
 * activation to start a delete action.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using BelreVo.Chronos.Services.Component;
using BelreVo.Chronos.Services.Research;
using BelreVo.Interop.CoiDirector;
using BelreVo.Interop.CoiEvent;
using BelreVo.Utilities.Atlas;
using BelreVo.Utilities.Office;
using BelreVo.Utilities.Office.Outlook;

namespace BelreVo.Chronos.Services.Monitoring
{
    /// <summary>
    /// Service that monitors outlook appointments.
    /// </summary>
    public class AppointmentMonitorService : IDisposable
    {
        private readonly ChronosContext _context;
        private readonly AppointmentsMonitor _appointmentsMonitor;
        /// <summary>
        /// Set only for the duration of a PendingAction scope; InspectorActivated uses it when its
        /// key matches the activated appointment.
        /// </summary>
        private PendingActionRequest? _pendingActionRequest;

        /// <summary>
        /// Together with _refCount this is static, so every caller of GetInstance shares one
        /// service and one reference count.
        /// </summary>
        private static AppointmentMonitorService _sidebarTriggerService;
        private static int _refCount;

        /// <summary>
        /// Get instance of sidebar trigger service
        /// Call to this should be users of this service
        /// If the service is not available it will be started
        /// </summary>
        /// <param name="context"></param>
        /// <returns></returns>
        internal static AppointmentMonitorService GetInstance(ChronosContext context)
        {
            // The count rises before any other check. Example: two GetInstance calls give a count
            // of 2, so only the second Dispose reaches Stop.
            _refCount++;

            if (_sidebarTriggerService != null)
            {
                return _sidebarTriggerService;
            }

            // A null context matters only while no instance exists; once one does, it is returned
            // whatever context is passed.
            if (context == null)
            {
                return null;
            }

            _sidebarTriggerService = new AppointmentMonitorService(context);
            return _sidebarTriggerService;
        }

        /// <summary>
        /// Protected constructor, go through GetInstance to obtain a instance of the service.
        /// </summary>
        /// <param name="context"></param>
        protected AppointmentMonitorService(ChronosContext context)
        {
            _context = context;
            _appointmentsMonitor = new AppointmentsMonitor();
            _pendingActionRequest = null;
        }

        public void Start()
        {
            if (_context == null)
            {
                return;
            }

            // Handlers are added only when the event group is not yet enabled, so a second Start
            // does not subscribe them twice.
            if (!_context.Application.IsNotifyEnabled(ChronosOutlookApplicationEvent.InspectorEvents))
            {
                _context.Application.InspectorActivated += Application_InspectorActivated;
                _context.Application.InspectorClosed += Application_InspectorClosed;
                _context.Application.SetNotify(ChronosOutlookApplicationEvent.InspectorEvents, true);
            }

            if (!_context.Application.IsNotifyEnabled(ChronosOutlookApplicationEvent.ExplorerEvents))
            {
                _context.Application.ExplorerSelectionChanged += Application_ExplorerSelectionChanged;
                _context.Application.SetNotify(ChronosOutlookApplicationEvent.ExplorerEvents, true);
            }

            // Lets the appointments monitor ask this service to hook or unhook each appointment's
            // before-delete handling through Appointment_RegisterChangeHandler.
            _appointmentsMonitor.OnRegisterAppointmentChangeHandler += Appointment_RegisterChangeHandler;
        }

        public void Stop()
        {
            var chronosOutlookApplication = _context.Application;

            if (chronosOutlookApplication != null)
            {
                // Notifications are switched off before the handlers are removed, the reverse of
                // the order used in Start.
                if (chronosOutlookApplication.IsNotifyEnabled(ChronosOutlookApplicationEvent.InspectorEvents))
                {
                    chronosOutlookApplication.SetNotify(ChronosOutlookApplicationEvent.InspectorEvents, false);
                    chronosOutlookApplication.InspectorActivated -= Application_InspectorActivated;
                    chronosOutlookApplication.InspectorClosed -= Application_InspectorClosed;
                }

                if (chronosOutlookApplication.IsNotifyEnabled(ChronosOutlookApplicationEvent.ExplorerEvents))
                {
                    chronosOutlookApplication.SetNotify(ChronosOutlookApplicationEvent.ExplorerEvents, false);
                    _context.Application.ExplorerSelectionChanged -= Application_ExplorerSelectionChanged;
                }

                _appointmentsMonitor.OnRegisterAppointmentChangeHandler -= Appointment_RegisterChangeHandler;
            }
        }

        public void OnShowAndActionFinish(string eventParams)
        {
            if (_context == null)
            {
                return;
            }

            // An empty parameter string returns before deserialization is attempted.
            if (eventParams == "")
            {
                // This corresponds UI mode literal "None"
                return;
            }

            var param = AppointmentOnActionEventParam.DeSerialize<AppointmentOnActionFinishParam>(eventParams);

            OfficeLogger.Debug(string.Format("FireOnActionFinish: Event: {0} - Processing", param.EventType));

            // A finish for an appointment that is no longer monitored, for example one already
            // removed, is only logged.
            if (!_appointmentsMonitor.ContainsKey(param.OutlookObjKey))
            {
                OfficeLogger.Info("ShowAndActionFinish: Unable to find on action item for the given object key.");
                return;
            }

            var monitor = _appointmentsMonitor[param.OutlookObjKey];

            // A null EventType is mapped through the enum's default value.
            monitor.OnActionFinish(AppointmentsMonitor.AppointmentMonitor.OutlookAppointmentEventTypeToAction(param.EventType.GetValueOrDefault()));

            switch (param.EventType)
            {
                case OutlookAppointmentEventType.OutlookAppointmentEventBeforeDelete:
                    // After a delete the monitor is dropped unconditionally and nulled, so the
                    // idle check below skips it.
                    _appointmentsMonitor.Remove(monitor);
                    monitor = null;
                    break;
                case OutlookAppointmentEventType.OutlookAppointmentEventCancelerInvitation:
                    // When the cancelled invitation is selected in an explorer, the monitor is
                    // rebuilt from a fresh Outlook object; the replacement, or null if the key no
                    // longer resolves to an appointment, goes on to the idle check.
                    if (monitor.CurrentState.HasFlag(AppointmentsMonitor.AppointmentMonitor.State.Selected))
                    {
                        // Cancel button might call delete event.
                        ReleaseThenReferenceAnew(ref monitor);
                    }
                    break;
            }

            // Any remaining monitor with nothing left to track is removed from the collection.
            if (monitor?.IsIdle() == true)
            {
                _appointmentsMonitor.Remove(monitor);
            }
        }

        private bool MustForceSidebarInAppointments(OutlookAppointment appointment)
        {
            // Forcing applies only to non-recurring appointments, and only when the registry value
            // exists and equals "True" exactly in a case-sensitive string comparison.
            return (appointment.Recurrence == OutlookAppointmentRecurrence.OutlookAppointmentNotARecurringEvent) &&
                   RegistryHelper.RegistrySettingExists(Properties.Resources.OutlookSidebarSettingRegistryPath, Properties.Resources.ForceSidebarInAppointmentsRegName) &&
                   RegistryHelper.GetRegistryStringSetting(Properties.Resources.OutlookSidebarSettingRegistryPath, Properties.Resources.ForceSidebarInAppointmentsRegName) == "True";
        }

        public void Application_ExplorerSelectionChanged(object sender, OutlookExplorerSelectionChangedArgs args)
        {
            var handle = args.ExplorerHandle;
            var explorerRef = new OutlookWindowRef(OutlookHandleType.OutlookHandleTypeExplorer, handle);
            // A null key returns before the previous selection is released, so the old selection
            // stays recorded for this explorer.
            var selectionKey = _context.Application.FetchCurrentObjKey(explorerRef);

            if (selectionKey == null)
            {
                return; // Not an appointment
            }

            // The monitor previously selected in this explorer is unselected first and removed if
            // that left it idle.
            if (_appointmentsMonitor.HasSelection(handle))
            {
                var previousSelectedAppointment = _appointmentsMonitor.GetSelection(handle);
                previousSelectedAppointment.ExplorerUnselect(handle);
                if (previousSelectedAppointment.IsIdle())
                {
                    _appointmentsMonitor.Remove(previousSelectedAppointment);
                }
            }

            using (var item = _context.Application.FetchObject(selectionKey))
            {
                if (item == null) // Not handled by chronos
                {
                    return;
                }

                var outlookAppointment = item as OutlookAppointment;

                if (outlookAppointment == null)
                {
                    // Appointment not handled yet
                    return;
                }

                var adapter = new ResearchMeetingAdapter(outlookAppointment);

                // Appointments without research data get no monitor at all, even when selected.
                if (!adapter.HasResearchData())
                {
                    // Sidebar not started yet, no research data
                    outlookAppointment = null;
                }

                if (outlookAppointment != null)
                {
                    // An existing monitor for the key is reused, so one monitor can be selected in
                    // several explorers.
                    AppointmentsMonitor.AppointmentMonitor appointmentMonitor = _appointmentsMonitor.ContainsKey(selectionKey) ?
                        _appointmentsMonitor[selectionKey] : _appointmentsMonitor.Create(outlookAppointment);

                    appointmentMonitor.ExplorerSelect(handle);
                }
            }
        }

        public void Appointment_RegisterChangeHandler(object sender, AppointmentsMonitor.OnRegisterChangerHandlerEventArgs args)
        {
            if (args.Appointment == null)
            {
                return;
            }

            // Only before-delete events are hooked while registered; unregistering passes
            // OutlookNoEvent instead.
            if (args.Register)
            {
                args.Appointment.ChangeHandler += Appointment_Changed;
                args.Appointment.HookEvents(OutlookAppointmentEventType.OutlookAppointmentEventBeforeDelete);
            }
            else
            {
                args.Appointment.ChangeHandler -= Appointment_Changed;
                args.Appointment.HookEvents(OutlookAppointmentEventType.OutlookNoEvent);
            }
        }

        private void Appointment_OnDeleteEvent(OutlookAppointmentEventArgs args)
        {
            var appointment = args.Obj;

            // A delete event for an unmonitored key is logged and then rethrown to the event
            // source.
            if (!_appointmentsMonitor.ContainsKey(appointment.Key))
            {
                var exception = new System.Exception("Try to handle delete event on a non monitored Outlook item.");
                OfficeLogger.Error(exception);
                throw exception;
            }

            var monitor = _appointmentsMonitor[appointment.Key];

            // The state flags are tested in order: OnDisplay takes precedence over OnAction, and
            // both take precedence over the received-from-someone-else test.
            if (monitor.CurrentState.HasFlag(AppointmentsMonitor.AppointmentMonitor.State.OnDisplay))
            {
                // If the inspector has been closed, focus on it and cancel delete event.
                // Push back the ball in the user court.
                appointment.SetFocus();
                // True marks the event as handled here, while the two branches below set false so
                // that the delete proceeds.
                args.EventHasBeenProcessed = true;
                return;
            }

            if (monitor.CurrentState.HasFlag(AppointmentsMonitor.AppointmentMonitor.State.OnAction))
            {
                // If we are deleting the item from the sidebar, we should not prevent for that.
                args.EventHasBeenProcessed = false;
                return;
            }

            if (appointment.WasReceivedFromSomeoneElse)
            {
                // Deleted items received do not create any issue, cancel them is just confusing.
                args.EventHasBeenProcessed = false;
                return;
            }

            // Be sure not to create dangling reference to the appointment.outlook object.
            var appointmentKey = new OutlookObjKey(args.Obj.Key);

            // The work is queued on the UI task scheduler instead of running inside the delete
            // event, and EventHasBeenProcessed is not set on this path. Inside the task,
            // PendingAction publishes a BeforeDelete request for this key while appointment.Show()
            // runs and restores the previous request afterwards. An inspector activation raised
            // during Show therefore starts a delete action instead of OutlookNoEvent.
            var task = new Task(() =>
            {
                var pendingActionRequest = new PendingActionRequest
                {
                    AppointmentKey = appointmentKey,
                    EventType = OutlookAppointmentEventType.OutlookAppointmentEventBeforeDelete
                };

                using (var pendingAction = new PendingAction(this))
                {
                    pendingAction.Request = pendingActionRequest;
                    appointment.Show();
                }
            });

            task.Start(_context.UiTaskScheduler);
        }

        public void Appointment_Changed(object sender, OutlookAppointmentEventArgs args)
        {
            // Non-cancellable events are ignored, and among the rest only BeforeDelete is acted
            // on.
            if (!args.CanBeCancelled)
            {
                // No need to process the event
                return;
            }

            if (args.EventType == OutlookAppointmentEventType.OutlookAppointmentEventBeforeDelete)
            {
                Appointment_OnDeleteEvent(args);
            }
        }

        private void SendAppointmentSnapshotCoiEvent(OutlookWindowRef windowRef, OutlookAppointment appointment, AppointmentSnapshotAction snapshotAction)
        {
            string snapshot = null;

            // Only Taken captures data; Invalidate sends a null snapshot, and a failed
            // TakeSnapshot sends nothing at all.
            if (snapshotAction == AppointmentSnapshotAction.Taken)
            {
                var outlookAppointmentSnapshot = new OutlookAppointmentSnapshot();

                if (!outlookAppointmentSnapshot.TakeSnapshot(appointment))
                {
                    return;
                }
                else
                {
                    snapshot = outlookAppointmentSnapshot.ToJson();
                }
            }

            var sidebarParamValue = AppointmentSnapshotEventParam.Serialize(new AppointmentSnapshotEventParam(windowRef, snapshot, snapshotAction));

            // Nothing is posted when the COM object does not expose ICoiEvent.
            if (!(new CoiEventImplClass() is ICoiEvent coiEvent))
            {
                return;
            }

            coiEvent.ActionID = "Sidebar.AppointmentSnapshot";
            coiEvent.SetProperty("SidebarParam", sidebarParamValue);
            _context.CoiDirectorInternal.PostCoiEvent(coiEvent);
        }

        public void Application_InspectorActivated(object sender, OutlookInspectorActivatedArgs args)
        {
            var application = _context.Application;

            var inspectorRef = new OutlookWindowRef(OutlookHandleType.OutlookHandleTypeInspector, args.InspectorHandle);
            var appointmentKey = application.FetchCurrentObjKey(inspectorRef);

            using (var item = application.FetchObject(appointmentKey))
            {
                if (!(item is OutlookAppointment appointment))
                {
                    return;
                }

                // The snapshot is sent for every appointment inspector, before the research-data
                // and registry checks.
                SendAppointmentSnapshotCoiEvent(inspectorRef, appointment, AppointmentSnapshotAction.Taken);

                var hasResearchData = new ResearchMeetingAdapter(appointment).HasResearchData();

                // Continues only for research meetings, or for non-recurring appointments forced
                // through the registry setting.
                if (!hasResearchData && (!MustForceSidebarInAppointments(appointment)))
                {
                    return;
                }

                try
                {
                    // The inspector is brought to the foreground and focused before the sidebar
                    // event is posted.
                    WinApi.SetForegroundWindow(inspectorRef.Handle);
                    WinApi.SetFocus(inspectorRef.Handle);

                    if (!(new CoiEventImplClass() is ICoiEvent coiEvent))
                    {
                        return;
                    }

                    // Forced appointments without research data get a plain show action with no
                    // SidebarParam and no monitor.
                    if (!hasResearchData)
                    {
                        // Show without action
                        coiEvent.ActionID = Properties.Resources.SidebarShowInCurrentWindowActionID;
                        _context.CoiDirectorInternal.PostCoiEvent(coiEvent);
                    }
                    else
                    {
                        // The event type stays OutlookNoEvent unless a pending request exists for
                        // this exact key, as the delete path sets while it shows the appointment.
                        OutlookAppointmentEventType? outlookAppointmentEventType = OutlookAppointmentEventType.OutlookNoEvent;

                        if (_pendingActionRequest != null)
                        {
                            var pendingActionRequest = _pendingActionRequest.Value;

                            if (pendingActionRequest.AppointmentKey.Equals(appointmentKey))
                            {
                                outlookAppointmentEventType = pendingActionRequest.EventType;
                            }
                        }

                        AppointmentsMonitor.AppointmentMonitor monitor = _appointmentsMonitor.ContainsKey(appointment.Key) ?
                            _appointmentsMonitor[appointment.Key] : _appointmentsMonitor.Create(appointment);

                        monitor.InspectorActivate(inspectorRef.Handle);

                        monitor.OnActionStart(inspectorRef, outlookAppointmentEventType.Value);

                        // SidebarParam is built as the monitor's event type name, then a question
                        // mark, then the serialized AppointmentOnActionStartParam made from the
                        // same monitor, read after OnActionStart has run.
                        var actionParams = monitor.EventType.ToString();
                        actionParams += "?";
                        var startNotification = new AppointmentOnActionStartParam(monitor);
                        actionParams += AppointmentOnActionEventParam.Serialize(startNotification);

                        coiEvent.ActionID = "Sidebar.ShowAndAction";
                        coiEvent.SetProperty("SidebarParam", actionParams);
                        _context.CoiDirectorInternal.PostCoiEvent(coiEvent);
                    }
                }
                catch (Exception exception)
                {
                    // Window or posting failures are logged here, and by this point the snapshot
                    // event has already been sent.
                    OfficeLogger.Error(exception);
                }
            }
        }

        public void Application_InspectorClosed(object sender, OutlookInspectorClosedArgs args)
        {
            var application = _context.Application;

            var windowRef = new OutlookWindowRef(OutlookHandleType.OutlookHandleTypeInspector, args.InspectorHandle);
            // The key can be null, and the monitor displaying this inspector is then found by
            // window handle instead.
            var appointmentKey = application.FetchCurrentObjKey(windowRef);

            AppointmentsMonitor.AppointmentMonitor monitor = null;

            if (appointmentKey != null)
            {
                using (var item = application.FetchObject(appointmentKey))
                {
                    if (!(item is OutlookAppointment appointment))
                    {
                        return;
                    }

                    // Invalidates the sidebar's snapshot for this window; only research meetings
                    // go on to update a monitor.
                    SendAppointmentSnapshotCoiEvent(windowRef, appointment, AppointmentSnapshotAction.Invalidate);

                    var researchMeetingAdapter = new ResearchMeetingAdapter(appointment);

                    if (!researchMeetingAdapter.HasResearchData())
                    {
                        return;
                    }

                    if (_appointmentsMonitor.ContainsKey(appointmentKey))
                    {
                        monitor = _appointmentsMonitor[appointmentKey];
                    }
                }
            }
            else if (_appointmentsMonitor.HasAppointmentOnDisplay(windowRef.Handle))
            {
                monitor = _appointmentsMonitor.AppointmentOnDisplay(windowRef.Handle);
            }

            // Closing the inspector may leave the monitor idle, and in that case it is dropped.
            if (monitor != null)
            {
                monitor.InspectorClose(windowRef.Handle);

                if (monitor.IsIdle())
                {
                    _appointmentsMonitor.Remove(monitor);
                }
            }
        }

        public void ReleaseThenReferenceAnew(ref AppointmentsMonitor.AppointmentMonitor appointmentMonitor)
        {
            var objKey = appointmentMonitor.OutlookObjKey;

            // Explorer handles are captured before removal, so the new monitor can be selected in
            // the same explorers.
            IList<IntPtr> handles = _appointmentsMonitor.GetRelatedExplorerHandles(objKey);

            foreach (var handle in handles)
            {
                // Removing an appointments while an appointment is selected, the outlook object reference remains
                // into memory until the appointment get unselected.
                _appointmentsMonitor.GetSelection(handle).ExplorerUnselect(handle);
            }

            _appointmentsMonitor.Remove(appointmentMonitor);
            // The caller's reference stays null if the object can no longer be fetched as an
            // appointment.
            appointmentMonitor = null;

            using (var item = _context.Application.FetchObject(objKey))
            {
                if (!(item is OutlookAppointment outlookAppointment))
                {
                    return;
                }

                // A new monitor is created from the freshly fetched object and selected again in
                // each captured explorer.
                appointmentMonitor = _appointmentsMonitor.Create(outlookAppointment);

                foreach (var handle in handles)
                {
                    appointmentMonitor.ExplorerSelect(handle);
                }
            }
        }

        private void OnDispose()
        {
            Stop();
        }

        /// <summary>
        /// Releases the sidebar trigger service instance
        /// Service is physically disposed when every Dispose call is matching a GetInstance call
        /// </summary>
        public void Dispose()
        {
            // The count is static, so Dispose on the shared instance releases one GetInstance
            // reference, and extra calls at zero are ignored. Example: a count of 2 drops to 1
            // with no effect, then to 0, at which point Stop runs.
            var refCount = _refCount;

            if (refCount <= 0)
            {
                return;
            }

            _refCount = refCount - 1;

            if (_refCount == 0)
            {
                OnDispose();
            }
        }

        /// <summary>
        /// Scoped override of the service's pending request: setting Request saves the old value
        /// and installs the new one, and Dispose puts the saved value back, so nested scopes unwind
        /// in order. Disposing without ever setting Request writes null.
        /// </summary>
        private class PendingAction : IDisposable
        {
            private readonly AppointmentMonitorService _service;
            private PendingActionRequest? _oldPendingActionRequest;

            public PendingActionRequest Request
            {
                set
                {
                    _oldPendingActionRequest = _service._pendingActionRequest;
                    _service._pendingActionRequest = value;
                }
            }

            public PendingAction(AppointmentMonitorService service)
            {
                _service = service;
            }

            public void Dispose()
            {
                _service._pendingActionRequest = _oldPendingActionRequest;
            }
        }

        /// <summary>
        /// Pairs an appointment key with the event type to start when that appointment's inspector
        /// activates; the service holds it as a nullable, so null means no request.
        /// </summary>
        private struct PendingActionRequest
        {
            public OutlookObjKey AppointmentKey;
            public OutlookAppointmentEventType EventType;
        }
    }
}
