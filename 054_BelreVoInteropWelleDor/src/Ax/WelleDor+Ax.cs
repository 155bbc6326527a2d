/*
 * Hosts a COM chart control in Windows Forms by deriving from AxHost with a fixed class id. AxHost
 * calls AttachInterfaces to cast the hosted object to _DWelleDor and keep it in ocx. It then calls
 * CreateSink to connect a WelleDorEventMulticaster to the control's connection point, and
 * DetachSink to disconnect it later. Every public property and method checks ocx and forwards to
 * it, so none of them works before the control is attached. The internal RaiseOn* methods let
 * other types in the assembly fire the public events. The small classes at the end carry COM event
 * parameters as public fields.
 */
namespace BelreVo.Interop.WelleDor.Ax
{
    using BelreVo.Interop.WelleDor;
    using System;
    using System.ComponentModel;
    using System.Windows.Forms;
    using Microsoft.Win32;
    using System.Runtime.InteropServices;
    
    
    /// <summary>
    /// The class id here matches the string the constructor passes to the AxHost base, so both must
    /// be changed together.
    /// </summary>
    [AxHost.ClsidAttribute("{12759365-c6b8-11d2-9763-0080c7ed10da}")]
    [DesignTimeVisible(true)]
    [DefaultEvent("ChartEvent")]
    public class WelleDor : AxHost
    {
        
        /// <summary>
        /// Stays null until AttachInterfaces succeeds; while it is null every forwarding member
        /// throws InvalidActiveXStateException instead of calling into COM.
        /// </summary>
        private _DWelleDor ocx;
        
        /// <summary>
        /// Created in CreateSink with a reference back to this control, and passed to the
        /// connection point as the object that receives the control's events.
        /// </summary>
        private WelleDorEventMulticaster eventMulticaster;
        
        /// <summary>
        /// Kept only so DetachSink can disconnect the event sink that CreateSink connected.
        /// </summary>
        private AxHost.ConnectionPointCookie cookie;
        
        public WelleDor() : 
                base("12759365-c6b8-11d2-9763-0080c7ed10da")
        {
            // Hands AxHost a delegate to this class's AboutBox, so AxHost's about-box request goes
            // through the same ocx null check as every other member.
            SetAboutBoxDelegate(new AxHost.AboutBoxDelegate(AboutBox));
        }
        
        /// <summary>
        /// Hidden from designer serialization, so the designer writes no Source assignment into
        /// generated code; reads and writes go straight to the COM property.
        /// </summary>
        [DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Hidden)]
        [DispIdAttribute(11)]
        public virtual string Source
        {
            get
            {
                if ((ocx == null))
                {
                    throw new AxHost.InvalidActiveXStateException("Source", AxHost.ActiveXInvokeKind.PropertyGet);
                }
                return ocx.Source;
            }
            set
            {
                if ((ocx == null))
                {
                    throw new AxHost.InvalidActiveXStateException("Source", AxHost.ActiveXInvokeKind.PropertySet);
                }
                ocx.Source = value;
            }
        }
        
        /// <summary>
        /// These events have no subscribers of their own on the COM side; they fire only when a
        /// RaiseOn* method below is called.
        /// </summary>
        public event _DWelleDorEvents_ChartEventEventHandler ChartEvent;
        
        public event EventHandler ClickEvent;
        
        public event EventHandler DblClick;
        
        public event _DWelleDorEvents_KeyDownEventHandler KeyDownEvent;
        
        public event _DWelleDorEvents_KeyPressEventHandler KeyPressEvent;
        
        public event _DWelleDorEvents_KeyUpEventHandler KeyUpEvent;
        
        public event _DWelleDorEvents_MouseDownEventHandler MouseDownEvent;
        
        public event _DWelleDorEvents_MouseUpEventHandler MouseUpEvent;
        
        public virtual void ClearAll()
        {
            if ((ocx == null))
            {
                throw new AxHost.InvalidActiveXStateException("ClearAll", AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            ocx.ClearAll();
        }
        
        /// <summary>
        /// The exception names the COM member Refresh rather than this wrapper's own name, because
        /// that is the call made on ocx.
        /// </summary>
        public virtual void RefreshChart()
        {
            if ((ocx == null))
            {
                throw new AxHost.InvalidActiveXStateException("Refresh", AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            ocx.Refresh();
        }
        
        /// <summary>
        /// Any non-zero COM result counts as success, so 1 and -1 both give true and only 0 gives
        /// false; the boolean wrappers below follow the same rule.
        /// </summary>
        public virtual bool AddObject(string name, ObjectType obType, AddFlags flags, string label, object data)
        {
            if ((ocx == null))
            {
                throw new AxHost.InvalidActiveXStateException("AddObject", AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            bool retVal = (ocx.AddObject(name, obType, flags, label, data) != 0);
            return retVal;
        }
        
        public virtual bool DeleteObject(string name, DeleteFlags flags)
        {
            if ((ocx == null))
            {
                throw new AxHost.InvalidActiveXStateException("DeleteObject", AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            bool retVal = (ocx.DeleteObject(name, flags) != 0);
            return retVal;
        }
        
        public virtual bool SetAttribute(string @object, SetFlags flags, string attribute, object value)
        {
            if ((ocx == null))
            {
                throw new AxHost.InvalidActiveXStateException("SetAttribute", AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            bool retVal = (ocx.SetAttribute(@object, flags, attribute, value) != 0);
            return retVal;
        }
        
        public virtual bool SetChild(string parent, object child, ChildFlags flags)
        {
            if ((ocx == null))
            {
                throw new AxHost.InvalidActiveXStateException("SetChild", AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            bool retVal = (ocx.SetChild(parent, child, flags) != 0);
            return retVal;
        }
        
        public virtual bool ClearObject(string name, ClearFlags flags)
        {
            if ((ocx == null))
            {
                throw new AxHost.InvalidActiveXStateException("ClearObject", AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            bool retVal = (ocx.ClearObject(name, flags) != 0);
            return retVal;
        }
        
        /// <summary>
        /// The COM value is returned unconverted, so callers must cast it to the type they expect
        /// for the attribute.
        /// </summary>
        public virtual object GetAttribute(string @object, GetFlags flags, string attribute)
        {
            if ((ocx == null))
            {
                throw new AxHost.InvalidActiveXStateException("GetAttribute", AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            object retVal = ocx.GetAttribute(@object, flags, attribute);
            return retVal;
        }
        
        public virtual object ObjectAction(string @object, ActionFlags flags, string action, object args)
        {
            if ((ocx == null))
            {
                throw new AxHost.InvalidActiveXStateException("ObjectAction", AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            object retVal = ocx.ObjectAction(@object, flags, action, args);
            return retVal;
        }
        
        public virtual bool UnsetChild(string parent, object child, ChildFlags flags)
        {
            if ((ocx == null))
            {
                throw new AxHost.InvalidActiveXStateException("UnsetChild", AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            bool retVal = (ocx.UnsetChild(parent, child, flags) != 0);
            return retVal;
        }
        
        public virtual bool SetNamedChild(string parent, string name, object child, ChildFlags flags)
        {
            if ((ocx == null))
            {
                throw new AxHost.InvalidActiveXStateException("SetNamedChild", AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            bool retVal = (ocx.SetNamedChild(parent, name, child, flags) != 0);
            return retVal;
        }
        
        public virtual bool UnsetNamedChild(string parent, string name, object child, ChildFlags flags)
        {
            if ((ocx == null))
            {
                throw new AxHost.InvalidActiveXStateException("UnsetNamedChild", AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            bool retVal = (ocx.UnsetNamedChild(parent, name, child, flags) != 0);
            return retVal;
        }
        
        /// <summary>
        /// The index goes to the control unchanged; no range is checked here.
        /// </summary>
        public virtual bool SetSubAttribute(string @object, SetFlags flags, int index, string attribute, object value)
        {
            if ((ocx == null))
            {
                throw new AxHost.InvalidActiveXStateException("SetSubAttribute", AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            bool retVal = (ocx.SetSubAttribute(@object, flags, index, attribute, value) != 0);
            return retVal;
        }
        
        public virtual object GetSubAttribute(string @object, GetFlags flags, int index, string attribute)
        {
            if ((ocx == null))
            {
                throw new AxHost.InvalidActiveXStateException("GetSubAttribute", AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            object retVal = ocx.GetSubAttribute(@object, flags, index, attribute);
            return retVal;
        }
        
        public virtual void AboutBox()
        {
            if ((ocx == null))
            {
                throw new AxHost.InvalidActiveXStateException("AboutBox", AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            ocx.AboutBox();
        }
        
        /// <summary>
        /// Creates the multicaster first because the cookie constructor needs it as the sink. Any
        /// exception is swallowed, which leaves the control without event delivery and cookie
        /// unset, and no error reaches the caller.
        /// </summary>
        protected override void CreateSink()
        {
            try
            {
                this.eventMulticaster = new WelleDorEventMulticaster(this);
                this.cookie = new AxHost.ConnectionPointCookie(this.ocx, this.eventMulticaster, typeof(_DWelleDorEvents));
            }
            catch (Exception)
            {
            }
        }
        
        /// <summary>
        /// Disconnects the sink registered in CreateSink; any exception, including one from a
        /// cookie CreateSink never set, is swallowed.
        /// </summary>
        protected override void DetachSink()
        {
            try
            {
                this.cookie.Disconnect();
            }
            catch (Exception)
            {
            }
        }
        
        /// <summary>
        /// Caches the control's dispatch interface; if the cast fails the exception is swallowed
        /// and ocx stays null, so later calls throw InvalidActiveXStateException.
        /// </summary>
        protected override void AttachInterfaces()
        {
            try
            {
                this.ocx = ((_DWelleDor)(this.GetOcx()));
            }
            catch (Exception)
            {
            }
        }
        
        /// <summary>
        /// Does nothing when no handler is subscribed; otherwise passes the sender and arguments
        /// through unchanged. The other RaiseOn* methods below work the same way for their events.
        /// </summary>
        internal void RaiseOnChartEvent(object sender, _DWelleDorEvents_ChartEventEvent e)
        {
            if ((this.ChartEvent != null))
            {
                this.ChartEvent(sender, e);
            }
        }
        
        internal void RaiseOnClickEvent(object sender, EventArgs e)
        {
            if ((this.ClickEvent != null))
            {
                this.ClickEvent(sender, e);
            }
        }
        
        internal void RaiseOnDblClick(object sender, EventArgs e)
        {
            if ((this.DblClick != null))
            {
                this.DblClick(sender, e);
            }
        }
        
        internal void RaiseOnKeyDownEvent(object sender, _DWelleDorEvents_KeyDownEvent e)
        {
            if ((this.KeyDownEvent != null))
            {
                this.KeyDownEvent(sender, e);
            }
        }
        
        internal void RaiseOnKeyPressEvent(object sender, _DWelleDorEvents_KeyPressEvent e)
        {
            if ((this.KeyPressEvent != null))
            {
                this.KeyPressEvent(sender, e);
            }
        }
        
        internal void RaiseOnKeyUpEvent(object sender, _DWelleDorEvents_KeyUpEvent e)
        {
            if ((this.KeyUpEvent != null))
            {
                this.KeyUpEvent(sender, e);
            }
        }
        
        internal void RaiseOnMouseDownEvent(object sender, _DWelleDorEvents_MouseDownEvent e)
        {
            if ((this.MouseDownEvent != null))
            {
                this.MouseDownEvent(sender, e);
            }
        }
        
        internal void RaiseOnMouseUpEvent(object sender, _DWelleDorEvents_MouseUpEvent e)
        {
            if ((this.MouseUpEvent != null))
            {
                this.MouseUpEvent(sender, e);
            }
        }
    }
    
    /// <summary>
    /// Holds the four ChartEvent parameters in the order the constructor receives them; the fields
    /// are public and can be changed by any handler.
    /// </summary>
    public class _DWelleDorEvents_ChartEventEvent
    {
        
        public string eventName;
        
        public int x;
        
        public int y;
        
        public object data;
        
        public _DWelleDorEvents_ChartEventEvent(string eventName, int x, int y, object data)
        {
            this.eventName = eventName;
            this.x = x;
            this.y = y;
            this.data = data;
        }
    }
    
    public class _DWelleDorEvents_KeyDownEvent
    {
        
        public short keyCode;
        
        public short shift;
        
        /// <summary>
        /// Stores the key code and shift state exactly as given; no conversion to Windows Forms key
        /// types happens here.
        /// </summary>
        public _DWelleDorEvents_KeyDownEvent(short keyCode, short shift)
        {
            this.keyCode = keyCode;
            this.shift = shift;
        }
    }
    
    public class _DWelleDorEvents_KeyPressEvent
    {
        
        public short keyAscii;
        
        /// <summary>
        /// Keeps only the single key value of a key-press notification.
        /// </summary>
        public _DWelleDorEvents_KeyPressEvent(short keyAscii)
        {
            this.keyAscii = keyAscii;
        }
    }
    
    public class _DWelleDorEvents_KeyUpEvent
    {
        
        public short keyCode;
        
        public short shift;
        
        public _DWelleDorEvents_KeyUpEvent(short keyCode, short shift)
        {
            this.keyCode = keyCode;
            this.shift = shift;
        }
    }
    
    public class _DWelleDorEvents_MouseDownEvent
    {
        
        public short button;
        
        public short shift;
        
        public int x;
        
        public int y;
        
        /// <summary>
        /// Copies button, shift state and coordinates as received; the MouseUp class below has the
        /// same layout.
        /// </summary>
        public _DWelleDorEvents_MouseDownEvent(short button, short shift, int x, int y)
        {
            this.button = button;
            this.shift = shift;
            this.x = x;
            this.y = y;
        }
    }
    
    public class _DWelleDorEvents_MouseUpEvent
    {
        
        public short button;
        
        public short shift;
        
        public int x;
        
        public int y;
        
        public _DWelleDorEvents_MouseUpEvent(short button, short shift, int x, int y)
        {
            this.button = button;
            this.shift = shift;
            this.x = x;
            this.y = y;
        }
    }
}
