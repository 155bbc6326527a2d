/*
 * Typed wrappers around a COI event's property bag for the three progress-meter messages: start,
 * update and complete. Each type has one constructor that creates a new event with its action ID
 * and fills in the properties for sending. Another constructor wraps an existing event for
 * reading. Post sends the event through the director and then reads RESULT back from the same
 * event object.
 */
using BelreVo.Interop.CoiDirector;
using BelreVo.Interop.CoiEvent;
using BelreVo.Utilities.Atlas;

namespace BelreVo.Utilities.Office
{
    public abstract class ProgressMeterEvent
    {
        /// <summary>
        /// Every property getter and setter reads or writes this event directly, so the wrapper
        /// keeps no state of its own.
        /// </summary>
        protected readonly ICoiEvent2 CoiEvent;

        protected string ActionId
        {
            get { return CoiEvent.ActionID; }
            set { CoiEvent.ActionID = value; }
        }

        /// <summary>
        /// Stored under the RESULT key; all three message types share it.
        /// </summary>
        public ProgressMeterConstants.ProgressMeterResult Result
        {
            get { return GetProperty<ProgressMeterConstants.ProgressMeterResult>("RESULT"); }
            set { SetProperty("RESULT", value); }
        }

        protected ProgressMeterEvent(string actionId)
        {
            // Outgoing events are created here in process and tagged with the subclass's action
            // ID, such as ProgressMeter.Start.
            CoiEvent = CoCreateInstanceInProc.Create<ICoiEvent2>(typeof (CoiEventImplClass).GUID);
            ActionId = actionId;
        }

        protected ProgressMeterEvent(ICoiEvent2 coiEvent)
        {
            CoiEvent = coiEvent;
        }

        public ProgressMeterConstants.ProgressMeterResult Post(ICoiDirectorInternal coiDirectorInternal)
        {
            coiDirectorInternal.PostCoiEvent(CoiEvent);
            // Read after PostCoiEvent returns, so the value is whatever the event's RESULT
            // property holds at that point.
            return Result;
        }

        protected void SetProperty(string property, object value)
        {
            CoiEvent.SetProperty(property, value);
        }

        protected T GetProperty<T>(string property)
        {
            // A direct cast, so the stored value must unbox to T exactly; a boxed double can be
            // read as double?, but a boxed int cannot be read as bool.
            return (T)CoiEvent.GetProperty(property);
        }

        protected void SetOptionalProperty(string property, object value)
        {
            // Null values are skipped, so the key stays absent instead of holding null.
            if (value != null)
                SetProperty(property, value);
        }

        protected T GetOptionalProperty<T>(string property)
        {
            // Absent keys yield default(T), which is null for string and double?; an update
            // carrying only a status therefore reads back null for Value and Warning.
            return CoiEvent.PropertyExists(property) ? GetProperty<T>(property) : default(T);
        }
    }

    public class ProgressMeterStartEvent : ProgressMeterEvent
    {
        /// <summary>
        /// All four values are required properties and are always written to the event.
        /// </summary>
        public ProgressMeterStartEvent(string title, string status, bool indeterminate, bool cancelable)
            : base("ProgressMeter.Start")
        {
            Title = title;
            Status = status;
            Indeterminate = indeterminate;
            Cancelable = cancelable;
        }

        public ProgressMeterStartEvent(ICoiEvent2 coiEvent) : base(coiEvent)
        {}

        public string Title
        {
            get { return GetProperty<string>("TITLE"); }
            private set { SetProperty("TITLE", value); }
        }

        public string Status
        {
            get { return GetProperty<string>("STATUS"); }
            private set { SetProperty("STATUS", value); }
        }

        public bool Indeterminate
        {
            get { return GetProperty<bool>("INDETERMINATE"); }
            private set { SetProperty("INDETERMINATE", value); }
        }

        public bool Cancelable
        {
            get { return GetProperty<bool>("CANCELABLE"); }
            private set { SetProperty("CANCELABLE", value); }
        }
    }

    public class ProgressMeterUpdateEvent : ProgressMeterEvent
    {
        /// <summary>
        /// Any null argument is left out of the event; for example, a status with a null value and
        /// a null warning sends only STATUS.
        /// </summary>
        public ProgressMeterUpdateEvent(string status, double? value, string warning)
            : base("ProgressMeter.Update")
        {
            Status = status;
            Value = value;
            Warning = warning;
        }

        public ProgressMeterUpdateEvent(ICoiEvent2 coiEvent) : base(coiEvent)
        {}

        public string Status
        {
            get { return GetOptionalProperty<string>("STATUS"); }
            private set { SetOptionalProperty("STATUS", value); }
        }

        public double? Value
        {
            get { return GetOptionalProperty<double?>("VALUE"); }
            private set { SetOptionalProperty("VALUE", value); }
        }

        public string Warning
        {
            get { return GetOptionalProperty<string>("WARNING"); }
            private set { SetOptionalProperty("WARNING", value); }
        }
    }

    public class ProgressMeterCompleteEvent : ProgressMeterEvent
    {
        /// <summary>
        /// Force is always written, even when false, so a reader can use the required getter.
        /// </summary>
        public ProgressMeterCompleteEvent(bool force) : base("ProgressMeter.Complete")
        {
            Force = force;
        }

        public ProgressMeterCompleteEvent(ICoiEvent2 coiEvent) : base(coiEvent)
        {}


        public bool Force
        {
            get { return GetProperty<bool>("FORCE"); }
            private set { SetProperty("FORCE", value); }
        }
    }
}
