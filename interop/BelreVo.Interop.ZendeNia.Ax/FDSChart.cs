// Windows Forms host of the program's Unicode chart control (079, BelreVo.Interop.ZendeNia), as the
// WelleDor control has its own (054's Ax): written from its caller (040's AGChartUnicode), which
// hosts the control, hands it actions and reads its chart events. Only the called members.
using System;
using System.ComponentModel;
using System.Runtime.InteropServices;
using System.Windows.Forms;

namespace BelreVo.Interop.ZendeNia.Ax
{
    /// <summary>
    /// Signature of ChartEvent's handlers; the sender they receive is the FDSChart itself, as
    /// EventSink passes its parent.
    /// </summary>
    public delegate void _DFDSChartEvents_ChartEventEventHandler(object sender, _DFDSChartEvents_ChartEventEvent e);

    /// <summary>The arguments of the control's ChartEvent.</summary>
    public class _DFDSChartEvents_ChartEventEvent
    {
        public string eventName;
        public int x;
        public int y;
        public object data;

        public _DFDSChartEvents_ChartEventEvent(string eventName, int x, int y, object data)
        {
            this.eventName = eventName;
            this.x = x;
            this.y = y;
            this.data = data;
        }
    }

    /// <summary>
    /// The same class id the constructor hands to AxHost, which creates the control from it.
    /// </summary>
    [AxHost.Clsid("{7B02E914-3F7E-416B-B627-80B74848EE10}")]
    [DesignTimeVisible(true)]
    [DefaultEvent("ChartEvent")]
    public class FDSChart : AxHost
    {
        /// <summary>
        /// Stays null until AttachInterfaces casts the created control; every wrapper method
        /// reaches it through Ocx.
        /// </summary>
        private _DFDSChart ocx;
        /// <summary>
        /// Set by CreateSink and used only by DetachSink to disconnect the event sink.
        /// </summary>
        private AxHost.ConnectionPointCookie cookie;

        public FDSChart() : base("7B02E914-3F7E-416B-B627-80B74848EE10")
        {
        }

        public event _DFDSChartEvents_ChartEventEventHandler ChartEvent;

        public virtual void ClearAll()
        {
            Ocx("ClearAll").ClearAll();
        }

        /// <summary>The control answers a nonzero status when the object was deleted.</summary>
        public virtual bool DeleteObject(string name, DeleteFlags flags)
        {
            return Ocx("DeleteObject").DeleteObject(name, flags) != 0;
        }

        public virtual object ObjectAction(string @object, ActionFlags flags, string action, object args)
        {
            return Ocx("ObjectAction").ObjectAction(@object, flags, action, args);
        }

        /// <summary>
        /// The member name only labels the InvalidActiveXStateException thrown while the control is
        /// not attached.
        /// </summary>
        private _DFDSChart Ocx(string member)
        {
            return ocx ?? throw new AxHost.InvalidActiveXStateException(member, AxHost.ActiveXInvokeKind.MethodInvoke);
        }

        /// <summary>
        /// A failed cast is swallowed and leaves ocx null, so the failure surfaces later as an
        /// exception from Ocx on the first method call.
        /// </summary>
        protected override void AttachInterfaces()
        {
            try
            {
                ocx = (_DFDSChart)GetOcx();
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// Connects an EventSink to the control's _DFDSChartEvents connection point; if this fails,
        /// cookie stays null and no chart event reaches the host.
        /// </summary>
        protected override void CreateSink()
        {
            try
            {
                cookie = new AxHost.ConnectionPointCookie(ocx, new EventSink(this), typeof(_DFDSChartEvents));
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// When CreateSink failed, cookie is null and the exception this raises is caught, so
        /// detaching never throws.
        /// </summary>
        protected override void DetachSink()
        {
            try
            {
                cookie.Disconnect();
            }
            catch (Exception)
            {
            }
        }

        internal void RaiseOnChartEvent(object sender, _DFDSChartEvents_ChartEventEvent e)
        {
            // With no subscriber the event is dropped.
            ChartEvent?.Invoke(sender, e);
        }

        /// <summary>Relays the control's chart events to the host; the stock events are not relayed.</summary>
        [ClassInterface(ClassInterfaceType.None)]
        private sealed class EventSink : _DFDSChartEvents
        {
            private readonly FDSChart _parent;

            public EventSink(FDSChart parent)
            {
                _parent = parent;
            }

            /// <summary>
            /// The name, coordinates and data pass through unchanged, with the parent control as
            /// sender.
            /// </summary>
            public void ChartEvent(string eventName, int x, int y, object data)
            {
                _parent.RaiseOnChartEvent(_parent, new _DFDSChartEvents_ChartEventEvent(eventName, x, y, data));
            }

            /// <summary>
            /// The sink must implement every method of the event interface; these stock events are
            /// accepted and ignored.
            /// </summary>
            public void Click() { }
            public void DblClick() { }
            public void KeyDown(ref short keyCode, short shift) { }
            public void KeyPress(ref short keyAscii) { }
            public void KeyUp(ref short keyCode, short shift) { }
            public void MouseDown(short button, short shift, int x, int y) { }
            public void MouseUp(short button, short shift, int x, int y) { }
        }
    }
}
