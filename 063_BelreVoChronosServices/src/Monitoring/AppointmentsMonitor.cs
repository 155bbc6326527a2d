/*
 * Tracks Outlook appointments by object key and records which appointment is selected in each
 * explorer window and displayed in each inspector window. The outer monitor creates one
 * AppointmentMonitor per appointment and subscribes to its three events. Calls such as
 * ExplorerSelect or InspectorActivate update that monitor's state flags and raise those events,
 * and the outer handlers use them to fill the selection and display tables. A first selection,
 * when a register listener is attached, makes the outer monitor raise
 * OnRegisterAppointmentChangeHandler with register true, and disposal raises it with false. Each
 * action start takes a number from the shared counter, and the start and finish param classes
 * carry a monitor's key, event type, window and number as JSON.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using BelreVo.Utilities.Office.Outlook;
using Newtonsoft.Json;

namespace BelreVo.Chronos.Services.Monitoring
{
    /// <summary>
    /// SerializeObject uses the runtime type, so passing a start or finish param writes that
    /// class's own fields.
    /// </summary>
    public class AppointmentOnActionEventParam
    {
        public static string Serialize(AppointmentOnActionEventParam appointmentOnActionEventParam)
        {
            return JsonConvert.SerializeObject(appointmentOnActionEventParam);
        }

        public static TEventParam DeSerialize<TEventParam>(string stream)
        {
            return JsonConvert.DeserializeObject<TEventParam>(stream);
        }
    }

    public class AppointmentOnActionStartParam : AppointmentOnActionEventParam
    {  
        public OutlookObjKey OutlookObjKey;
        public OutlookAppointmentEventType? EventType;
        public OutlookWindowRef WindowRef;
        public int ActionSeqNo;

        /// <summary>
        /// Copies the monitor's current values; ActionSeqNo is -1 and EventType is null if no
        /// action has started on it yet.
        /// </summary>
        public AppointmentOnActionStartParam(AppointmentsMonitor.AppointmentMonitor appointmentMonitor)
        {
            OutlookObjKey = appointmentMonitor.OutlookObjKey;
            EventType = appointmentMonitor.EventType;
            WindowRef = appointmentMonitor.WindowRef;
            ActionSeqNo = appointmentMonitor.ActionSeqNo;
        }

        /// <summary>
        /// The parameterless constructor lets Newtonsoft.Json build an instance when reading one
        /// back.
        /// </summary>
        public AppointmentOnActionStartParam()
        {            
        }
    }

    /// <summary>
    /// Same fields as the start param, but the caller fills them in, since there is no constructor
    /// that reads a monitor.
    /// </summary>
    public class AppointmentOnActionFinishParam : AppointmentOnActionEventParam
    {
        public OutlookObjKey OutlookObjKey;
        public OutlookAppointmentEventType? EventType;
        public OutlookWindowRef WindowRef;
        public int ActionSeqNo;
    }
    
    public class AppointmentsMonitor
    {
        /// <summary>
        /// Holds one appointment and its state, and reports selection, inspector and change-handler
        /// changes through events instead of writing to the outer tables itself.
        /// </summary>
        public class AppointmentMonitor : IDisposable
        {            
            private readonly AppointmentsMonitor _appointmentsMonitor;
            private readonly OutlookAppointment _appointment;
            private OutlookWindowRef _windowRef;
            private OutlookAppointmentEventType? _eventType;
            /// <summary>
            /// A bit set of State flags, so an appointment can be selected, displayed and in an
            /// action at the same time.
            /// </summary>
            private State _state;
            /// <summary>
            /// Stays -1 until OnActionStart assigns a number from the outer counter.
            /// </summary>
            private int _actionSeqNo;
            /// <summary>
            /// Stops the register request from being raised more than once, and tells Dispose
            /// whether an unregister is owed.
            /// </summary>
            private bool _isChangeHandlerRegistered;

            /// <summary>
            /// Flags combine: Selected | OnDisplay is 0x03, and disabling Selected leaves 0x02, so
            /// IsIdle stays false until every flag is cleared.
            /// </summary>
            [Flags]
            public enum State
            {
                Idle      = 0x00,
                Selected  = 0x01,
                OnDisplay = 0x02,
                OnAction  = 0x04,
            }

            public enum Action
            {
                Unhandled,
                Delete,
                Close,
            }

            /// <summary>
            /// NewAppointment gives Delete and Close gives Close; every other event type falls
            /// through to Unhandled.
            /// </summary>
            public static Action OutlookAppointmentEventTypeToAction(OutlookAppointmentEventType eventType)
            {
                switch (eventType)
                {
                    case OutlookAppointmentEventType.NewAppointment:
                        {
                            return Action.Delete;
                        }
                    case OutlookAppointmentEventType.Close:
                        {
                            return Action.Close;
                        }                            
                }

                return Action.Unhandled;
            }

            /// <summary>
            /// Passed to the outer monitor with the explorer window handle and whether the
            /// appointment became selected or unselected there.
            /// </summary>
            public class SelectionEventArgs : EventArgs
            {
                public IntPtr ExplorerHandle { get; private set; }
                public bool IsSelected { get; private set; }

                public SelectionEventArgs(IntPtr explorerHandle, bool isSelected)
                {
                    ExplorerHandle = explorerHandle;
                    IsSelected = isSelected;
                }                
            }
            public event EventHandler<SelectionEventArgs> ExplorerSelectionChanged;

            public class InspectorEventArgs : EventArgs
            {
                public enum EventType
                {
                    Activate,
                    Close,
                }             

                public IntPtr InspectorHandle { get; private set; }
                public EventType Event { get; private set; }

                public InspectorEventArgs(IntPtr inspectorHandle, EventType eventType)
                {
                    InspectorHandle = inspectorHandle;
                    Event = eventType;
                }
            }
            public event EventHandler<InspectorEventArgs> OnInspectorEvent;

            /// <summary>
            /// True is sent on the first selection and false from Dispose; the outer monitor
            /// forwards it together with the appointment.
            /// </summary>
            public class RegisterChangeHandlerEventArgs : EventArgs
            {
                public bool Register { get; private set; }

                public RegisterChangeHandlerEventArgs(bool register)
                {
                    Register = register;
                }
            }
            public event EventHandler<RegisterChangeHandlerEventArgs> RegisterAppointmentChangeHandler;

            public AppointmentMonitor(AppointmentsMonitor appointmentsMonitor, OutlookAppointment appointment)
            {
                _appointmentsMonitor = appointmentsMonitor;
                _appointment = appointment;
                // Matched by _appointment.Dispose() in Dispose, so each monitor has to be disposed
                // once it is dropped; Remove does this.
                _appointment.AddRef();
                _eventType = null;
                _state = State.Idle;
                _actionSeqNo = -1;
                _windowRef = null;
                _isChangeHandlerRegistered = false;
            }

            /// <summary>
            /// With no selection listener nothing is raised, not even the register request. The
            /// register flag is set only when a register listener exists, so a later selection
            /// tries again if none was attached at first.
            /// </summary>
            private void OnSelectionChange(IntPtr handle, bool selected)
            {
                if (ExplorerSelectionChanged == null)
                {
                    return;
                }

                if (selected && !_isChangeHandlerRegistered && RegisterAppointmentChangeHandler != null)
                {
                    RegisterAppointmentChangeHandler(this, new RegisterChangeHandlerEventArgs(register: true));
                    _isChangeHandlerRegistered = true;
                }

                ExplorerSelectionChanged(this, new SelectionEventArgs(handle, selected));
            }

            /// <summary>
            /// The flag is set before the event is raised, so listeners already see the updated
            /// CurrentState.
            /// </summary>
            public void ExplorerSelect(IntPtr handle)
            {
                Enable(State.Selected);
                OnSelectionChange(handle, true);
            }

            public void ExplorerUnselect(IntPtr handle)
            {
                // Clears Selected even if another explorer still has the appointment selected,
                // because the flag is one bit and does not count explorers.
                Disable(State.Selected);
                OnSelectionChange(handle, false);
            }

            private void NotifyInspectorEvent(IntPtr handle, InspectorEventArgs.EventType eventType)
            {
                if (OnInspectorEvent == null)
                {
                    return;
                }

                OnInspectorEvent(this, new InspectorEventArgs(handle, eventType));
            }

            public void InspectorActivate(IntPtr handle)
            {
                Enable(State.OnDisplay);
                NotifyInspectorEvent(handle, InspectorEventArgs.EventType.Activate);
            }

            /// <summary>
            /// Clears OnDisplay even if another inspector still shows the appointment, because the
            /// flag is one bit and does not count inspectors.
            /// </summary>
            public void InspectorClose(IntPtr handle)
            {
                Disable(State.OnDisplay);
                NotifyInspectorEvent(handle, InspectorEventArgs.EventType.Close);
            }

            /// <summary>
            /// A second start overwrites the window, the event type and the sequence number, so
            /// these always describe the latest action.
            /// </summary>
            public void OnActionStart(OutlookWindowRef windowRef, OutlookAppointmentEventType eventType)
            {
                _windowRef = windowRef;
                _eventType = eventType;
                Enable(State.OnAction);
                _actionSeqNo = _appointmentsMonitor.NextActionSequenceId();
            }

            /// <summary>
            /// Clears only OnAction; the window ref, event type and sequence number keep the values
            /// set by the last start.
            /// </summary>
            public void OnActionFinish(Action actionPerformed)
            {
                Disable(State.OnAction);                
            }

            public OutlookAppointmentEventType? EventType
            {
                get
                {
                    return _eventType;
                }

                private set
                {
                    _eventType = value;
                }
            }

            /// <summary>
            /// The public setter replaces the whole flag set, while Enable and Disable change only
            /// the given bits.
            /// </summary>
            public State CurrentState
            {
                get
                {
                    return _state;
                }

                set
                {
                    _state = value;
                }
            }

            /// <summary>
            /// True only when no flag is set, meaning not selected, not displayed and not in an
            /// action.
            /// </summary>
            public bool IsIdle()
            {
                return CurrentState == State.Idle;
            }

            public OutlookWindowRef WindowRef
            {
                get
                {	
                    return _windowRef;
                }
            }

            /// <summary>
            /// Read from the appointment itself; it is also the key under which the outer monitor
            /// stores this monitor.
            /// </summary>
            public OutlookObjKey OutlookObjKey
            {
                get
                {
                    return _appointment.Key;
                }
            }

            public int ActionSeqNo
            {
                get
                {
                    return _actionSeqNo;
                }
            }

            /// <summary>
            /// The outer monitor passes this appointment on in its register events.
            /// </summary>
            public OutlookAppointment Appointment
            {
                get
                {
                    return _appointment;
                }
            }

            public void Enable(State state)
            {
                _state |= state;
            }

            /// <summary>
            /// AND with the complement clears only the given bits: 0x07 &amp; ~0x04 gives 0x03.
            /// </summary>
            public void Disable(State state)
            {
                _state = _state & ~state;
            }

            /// <summary>
            /// Unregisters only if a selection registered earlier, and does so before the
            /// appointment is disposed. The outer Remove is still subscribed at this point, so the
            /// unregister request reaches OnRegisterAppointmentChangeHandler.
            /// </summary>
            public void Dispose()
            {
                if (_appointment != null)
                {
                    if (_isChangeHandlerRegistered && RegisterAppointmentChangeHandler != null)
                    {
                        RegisterAppointmentChangeHandler(this, new RegisterChangeHandlerEventArgs(register: false));
                        _isChangeHandlerRegistered = false;
                    }

                    _appointment.Dispose();
                }
            }
        }
        
        /// <summary>
        /// Outer event payload: the inner register flag plus the appointment, so outside listeners
        /// know which appointment the request is for.
        /// </summary>
        public class OnRegisterChangerHandlerEventArgs : EventArgs
        {            
            public bool Register { get; private set; }
            public OutlookAppointment Appointment { get; private set; }

            public OnRegisterChangerHandlerEventArgs(bool register, OutlookAppointment appointment)
            {
                Register = register;
                Appointment = appointment;
            }
        }

        /// <summary>
        /// Main table, with one monitor per object key; the two handle tables map an explorer or
        /// inspector window handle to the monitor selected or displayed in it.
        /// </summary>
        private readonly IDictionary<OutlookObjKey, AppointmentMonitor> _appointmentsMonitored;
        private readonly IDictionary<IntPtr, AppointmentMonitor> _appointmentsSelected;
        private readonly IDictionary<IntPtr, AppointmentMonitor> _appointmentsOnDisplay;
        /// <summary>
        /// Shared by all monitors, so sequence numbers rise in the order actions start, whichever
        /// appointment they belong to.
        /// </summary>
        private int _nextActionSeqId;
        public event EventHandler<OnRegisterChangerHandlerEventArgs> OnRegisterAppointmentChangeHandler;

        public AppointmentsMonitor()
        {
            _appointmentsMonitored = new Dictionary<OutlookObjKey, AppointmentMonitor>();
            _appointmentsSelected = new Dictionary<IntPtr, AppointmentMonitor>();
            _appointmentsOnDisplay = new Dictionary<IntPtr, AppointmentMonitor>();
            _nextActionSeqId = 0;            
        }

        /// <summary>
        /// Post-increment: the first call returns 0, the next returns 1, and so on.
        /// </summary>
        public int NextActionSequenceId()
        {
            return _nextActionSeqId++;
        }

        public bool HasSelection(IntPtr handle)
        {
            return _appointmentsSelected.ContainsKey(handle);
        }

        /// <summary>
        /// The dictionary indexer throws KeyNotFoundException for an unknown handle, so check
        /// HasSelection first.
        /// </summary>
        public AppointmentMonitor GetSelection(IntPtr handle)
        {
            return _appointmentsSelected[handle];
        }

        /// <summary>
        /// Reverse lookup: if explorers 0x10 and 0x20 both have the appointment with key K
        /// selected, asking for K returns both handles; a key selected nowhere gives an empty list.
        /// </summary>
        public IList<IntPtr> GetRelatedExplorerHandles(OutlookObjKey objKey)
        {
            return _appointmentsSelected.Where(kvp => objKey.Equals(kvp.Value.OutlookObjKey)).Select(entry => entry.Key).ToList();
        }

        public bool HasAppointmentOnDisplay(IntPtr handle)
        {
            return _appointmentsOnDisplay.ContainsKey(handle);
        }

        /// <summary>
        /// Throws KeyNotFoundException for an unknown handle, so check HasAppointmentOnDisplay
        /// first.
        /// </summary>
        public AppointmentMonitor AppointmentOnDisplay(IntPtr handle)
        {
            return _appointmentsOnDisplay[handle];
        }

        /// <summary>
        /// Keeps one monitor per explorer handle. A select for a handle already present leaves the
        /// earlier monitor in place, and an unselect removes the entry whichever monitor sent it.
        /// </summary>
        private void Appointment_OnExplorerSelection(object sender, AppointmentMonitor.SelectionEventArgs args)
        {
            var explorerHandle = args.ExplorerHandle;

            if (args.IsSelected)
            {
                if (!_appointmentsSelected.ContainsKey(explorerHandle))
                {
                    _appointmentsSelected.Add(explorerHandle, sender as AppointmentMonitor);
                }
            }
            else
            {
                if (_appointmentsSelected.ContainsKey(explorerHandle))
                {
                    _appointmentsSelected.Remove(explorerHandle);
                }
            }
        }

        /// <summary>
        /// Same rules for inspectors: Activate adds an entry only for a new handle, and Close
        /// removes the handle's entry whichever monitor sent it.
        /// </summary>
        private void Appointment_OnInspectorEvent(object sender, AppointmentMonitor.InspectorEventArgs args)
        {
            var inspectorHandle = args.InspectorHandle;

            switch (args.Event)
            {
                case AppointmentMonitor.InspectorEventArgs.EventType.Activate:
                    {
                        if (!_appointmentsOnDisplay.ContainsKey(inspectorHandle))
                        {
                            _appointmentsOnDisplay.Add(inspectorHandle, sender as AppointmentMonitor);
                        }

                        break;
                    }
                case AppointmentMonitor.InspectorEventArgs.EventType.Close:
                    {
                        if (_appointmentsOnDisplay.ContainsKey(inspectorHandle))
                        {
                            _appointmentsOnDisplay.Remove(inspectorHandle);
                        }

                        break;
                    }
            }
        }

        /// <summary>
        /// Forwards a monitor's register or unregister request outward with its appointment; the
        /// request is dropped if nobody listens or the sender is not an AppointmentMonitor.
        /// </summary>
        private void Appointment_RegisterChangeHandler(object sender, AppointmentMonitor.RegisterChangeHandlerEventArgs args)
        {
            if (OnRegisterAppointmentChangeHandler == null)
            {
                return;
            }

            var appointmentMonitor = sender as AppointmentMonitor;
            if (appointmentMonitor == null)
            {
                return;
            }

            var registerEvt = new OnRegisterChangerHandlerEventArgs(args.Register, appointmentMonitor.Appointment);
            OnRegisterAppointmentChangeHandler(this, registerEvt);
        }

        public bool ContainsKey(OutlookObjKey objKey)
        {
            return _appointmentsMonitored.ContainsKey(objKey);
        }

        /// <summary>
        /// The setter adds or replaces an entry directly, without the event wiring that Create
        /// does, and a replaced monitor is not disposed.
        /// </summary>
        public AppointmentMonitor this[OutlookObjKey objKey]
        {
            get
            {
                return _appointmentsMonitored[objKey];
            }

            set
            {
                _appointmentsMonitored[objKey] = value;
            }
        }

        /// <summary>
        /// The three handlers are wired before the monitor is added. A key that is already present
        /// makes Add throw ArgumentException, so check ContainsKey first.
        /// </summary>
        public AppointmentMonitor Create(OutlookAppointment appointment)
        {
            var appointmentMonitor = new AppointmentMonitor(this, appointment);
            appointmentMonitor.ExplorerSelectionChanged += Appointment_OnExplorerSelection;
            appointmentMonitor.OnInspectorEvent += Appointment_OnInspectorEvent;
            appointmentMonitor.RegisterAppointmentChangeHandler += Appointment_RegisterChangeHandler;
            Add(appointment.Key, appointmentMonitor);
            return appointmentMonitor;
        }

        private void Add(OutlookObjKey objKey, AppointmentMonitor appointmentMonitor)
        {
            _appointmentsMonitored.Add(objKey, appointmentMonitor);
        }

        private bool Remove(OutlookObjKey objKey)
        {
            return Remove(_appointmentsMonitored[objKey]);
        }

        /// <summary>
        /// Disposes before unsubscribing, so the unregister request raised from Dispose still
        /// reaches this instance. The monitor is disposed even when its key was not in the table,
        /// and false is returned in that case.
        /// </summary>
        public bool Remove(AppointmentMonitor appointmentMonitor)
        {
            var removed = _appointmentsMonitored.Remove(appointmentMonitor.OutlookObjKey);
            appointmentMonitor.Dispose();
            appointmentMonitor.RegisterAppointmentChangeHandler -= Appointment_RegisterChangeHandler;
            appointmentMonitor.OnInspectorEvent -= Appointment_OnInspectorEvent;
            appointmentMonitor.ExplorerSelectionChanged -= Appointment_OnExplorerSelection;
            return removed;
        }
    }    
}
