using System;

namespace BelreVo.Utilities.Office.Outlook
{
    /// <summary>
    /// Contains event information from OutlookAppointment Events
    /// </summary>
    public class OutlookAppointmentEventArgs : EventArgs
    {
        /// <summary>
        /// The object that generated the event
        /// </summary>
        public OutlookAppointment Obj
        {
            get;
            private set;
        }

        /// <summary>
        /// The type of event that is being performed
        /// </summary>
        public OutlookAppointmentEventType EventType
        {
            get;
            private set;
        }

        /// <summary>
        /// Describes whether the event is cancellable
        /// </summary>
        public bool CanBeCancelled
        {
            get;
            private set;
        }

        /// <summary>
        /// If the event is cancellable, setting this to true will cancel the event operation
        /// </summary>
        public bool Cancel
        {
            get;
            set;
        }

        /// <summary>
        /// Tells whether the receiving code has the event, so that developers can catch forgotten events
        /// </summary>
        public bool EventHasBeenProcessed
        {
            get;
            set;
        }

        /// <summary>
        /// Constructs OutlookAppointmentEventArgs
        /// </summary>
        /// <param name="obj">The object that generated the event</param>
        /// <param name="eventType">The type of event that is being performed</param>
        /// <param name="canBeCancelled">True if the event can be cancelled</param>
        public OutlookAppointmentEventArgs(OutlookAppointment obj, OutlookAppointmentEventType eventType, bool canBeCancelled = false)
        {
            Obj = obj;
            EventType = eventType;
            // Defaults to false when the caller omits it, so events are non-cancellable unless the
            // raiser says otherwise.
            CanBeCancelled = canBeCancelled;
            // Starts false on every event, so a handler must opt in to cancelling; callers should
            // honour it only when CanBeCancelled is true.
            Cancel = false;
            // Starts true, so a handler that wants forgotten events caught must clear it; an event
            // no handler touches reads as processed.
            EventHasBeenProcessed = true;
        }
    }

    /// <summary>
    /// Contains event information for end of action OutlookAppointment Events
    /// </summary>
    public class OutlookAppointmentOnEndOfActionEventArgs : EventArgs
    {
        /// <summary>
        /// The object that generated the event
        /// </summary>
        public OutlookAppointment Obj
        {
            get;
            private set;
        }

        /// <summary>
        /// The type of event that is being performed
        /// </summary>
        public OutlookAppointmentEventType EventType
        {
            get;
            private set;
        }

        /// <summary>
        /// Constructs OutlookAppointmentOnEndOfActionEventArgs
        /// </summary>
        /// <param name="obj">The object that generated the event</param>
        /// <param name="eventType">The type of event that is being performed</param>
        public OutlookAppointmentOnEndOfActionEventArgs(OutlookAppointment obj, OutlookAppointmentEventType eventType)
        {
            // This end-of-action variant carries no Cancel flag, since the action has already
            // finished by the time it is raised.
            Obj = obj;
            EventType = eventType;
        }
    }
}
