/*
 * Hosts a COM control inside Windows Forms. The constructor gives AxHost a class id; once AxHost
 * creates the control, AttachInterfaces stores the control's interface in ocx and CreateSink
 * connects a LorraNexEventMulticaster to the control's event interface. Each public method checks
 * ocx and passes its arguments unchanged to the member of the same name on that interface,
 * returning the result as object or bool. Events travel the other way: the control calls a method
 * on the multicaster, which wraps the arguments in an event-data object and has the wrapper raise
 * the matching .NET event with the wrapper as sender. For ValidateIdent and LookupBtnPressed, the
 * value a handler leaves in the event object goes back to the control through a ref parameter.
 */
namespace BelreVo.Interop.LorraNex.Ax
{
    using System;
    using System.Runtime.InteropServices;
    using System.Windows.Forms;

    /// <summary>
    ///This class wraps the ActiveX control BelreVo.Interop.LorraNex.LorraNex and exposes it as a Windows Forms control.
    ///All calls to and from the ActiveX control are marshaled appropriately.
    /// </summary>
    [System.Windows.Forms.AxHost.ClsidAttribute("{94200429-9296-4f52-b759-3e3abc677b56}")]
    [System.ComponentModel.DesignTimeVisible(true)]
    [System.ComponentModel.DefaultEvent("IdentifierChanged")]
    public class LorraNex : System.Windows.Forms.AxHost
    {
        /// <summary>
        /// Set only in AttachInterfaces. Until then it is null, and every forwarding method below
        /// treats null as not ready and throws instead of calling through.
        /// </summary>
        private _DLorraNex ocx = null;
        /// <summary>
        /// Sink object that the control calls into. CreateSink creates it and gives it a
        /// back-reference to this wrapper so it can raise the .NET events.
        /// </summary>
        private LorraNexEventMulticaster eventMulticaster = null;
        /// <summary>
        /// Handle to the connection between the control's event interface and eventMulticaster.
        /// DetachSink uses it to disconnect, so it only holds a value after CreateSink has
        /// succeeded.
        /// </summary>
        private System.Windows.Forms.AxHost.ConnectionPointCookie cookie;

        /// <summary>
        /// AxHost takes this string as the class id of the COM control to create, the same id as
        /// the ClsidAttribute on the class. The control is not created here, so ocx is still null
        /// after construction.
        /// </summary>
        public LorraNex() : base("94200429-9296-4f52-b759-3e3abc677b56")
        {
        }

        #region methods exposed from ActiveX

        /// <summary>
        /// Every method in this region follows one pattern. If ocx is null (the control is not
        /// created yet, or the cast in AttachInterfaces failed), it throws
        /// InvalidActiveXStateException with the method name and MethodInvoke as the kind of call.
        /// Otherwise it passes its arguments straight to the interface with no checking or
        /// conversion.
        /// </summary>
        public virtual void SetIsComboIDLookup(bool isComboIDLookup)
        {
            if (ocx == null)
            {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("SetIsComboIDLookup", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            this.ocx.SetIsComboIDLookup(isComboIDLookup);
        }
        
        public virtual void SetAddEdgarLookup(bool addEdgarLookup)
        {
            if (ocx == null)
            {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("SetAddEdgarLookup", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            this.ocx.SetAddEdgarLookup(addEdgarLookup);
        }
        
        public virtual void SetUseMarqueeLookup(bool useMarqueeLookup)
        {
            if (ocx == null)
            {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("SetUseMarqueeLookup", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            this.ocx.SetUseMarqueeLookup(useMarqueeLookup);
        }
        
        /// <summary>
        /// Takes and returns object, so the compiler checks nothing about the input, and the caller
        /// has to inspect the runtime type of whatever comes back.
        /// </summary>
        public virtual System.Object RunCommand(System.Object varInput)
        {
            if (ocx == null)
            {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("RunCommand", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            // The cast to object only widens; the value is returned as the control produced it.
            System.Object p11_Cast = ((System.Object)(this.ocx.RunCommand(varInput)));
            return p11_Cast;
        }
        
        public virtual System.Object GetCurrentIdent()
        {
            if (ocx == null)
            {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("GetCurrentIdent", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            System.Object p4_Cast = ((System.Object)(this.ocx.GetCurrentIdent()));
            return p4_Cast;
        }
        
        /// <summary>
        /// bOnlyValidatedIdents is passed to the control as is; any filtering happens inside the
        /// control, not in this wrapper.
        /// </summary>
        public virtual System.Object GetAllIdents(bool bOnlyValidatedIdents)
        {
            if (ocx == null)
            {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("GetAllIdents", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            System.Object p4_Cast = ((System.Object)(this.ocx.GetAllIdents(bOnlyValidatedIdents)));
            return p4_Cast;
        }
        
        public virtual System.Object GetIDLookupIdents()
        {
            if (ocx == null)
            {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("GetIDLookupIdents", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            System.Object p5_Cast = ((System.Object)(this.ocx.GetIDLookupIdents()));
            return p5_Cast;
        }
        
        /// <summary>
        /// filename and bFromLatestDate are forwarded untouched. The wrapper does not check that
        /// filename is non-null or names an existing file, so any such failure comes from the
        /// control.
        /// </summary>
        public virtual System.Object GetPortfolioIdents(string filename, bool bFromLatestDate)
        {
            if (ocx == null)
            {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("GetPortfolioIdents", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            System.Object p7_Cast = ((System.Object)(this.ocx.GetPortfolioIdents(filename, bFromLatestDate)));
            return p7_Cast;
        }
        
        /// <summary>
        /// A null identifier is forwarded unchanged, and the bool result is taken directly from the
        /// control.
        /// </summary>
        public virtual bool IsValid(string identifier)
        {
            if (ocx == null)
            {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("IsValid", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            bool p7_Cast = ((bool)(this.ocx.IsValid(identifier)));
            return p7_Cast;
        }
        
        /// <summary>
        /// identifiers is an untyped object, so nothing here checks that it is an array. Whatever
        /// it holds is passed to the control, which decides how to read it.
        /// </summary>
        public virtual bool AddIdentsArray(System.Object identifiers, bool bStripISO)
        {
            if (ocx == null)
            {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("AddIdentsArray", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            bool p8_Cast = ((bool)(this.ocx.AddIdentsArray(identifiers, bStripISO)));
            return p8_Cast;
        }
        
        /// <summary>
        /// The string form of AddIdentsArray. Both forward the same bStripISO flag and return the
        /// control's bool without interpreting it.
        /// </summary>
        public virtual bool AddIdentsStr(string identifiers, bool bStripISO)
        {
            if (ocx == null)
            {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("AddIdentsStr", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            bool p8_Cast = ((bool)(this.ocx.AddIdentsStr(identifiers, bStripISO)));
            return p8_Cast;
        }
        
        /// <summary>
        /// Same shape as AddIdentsArray but calls the control's SetIdentsArray. The wrapper keeps
        /// no copy of the identifiers, so later reads such as GetAllIdents ask the control again.
        /// </summary>
        public virtual bool SetIdentsArray(System.Object identifiers, bool bStripISO)
        {
            if (ocx == null)
            {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("SetIdentsArray", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            bool p8_Cast = ((bool)(this.ocx.SetIdentsArray(identifiers, bStripISO)));
            return p8_Cast;
        }
        
        public virtual bool SetIdentsStr(string identifiers, bool bStripISO)
        {
            if (ocx == null)
            {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("SetIdentsStr", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            bool p8_Cast = ((bool)(this.ocx.SetIdentsStr(identifiers, bStripISO)));
            return p8_Cast;
        }
        
        /// <summary>
        /// ClearBox and ClearWidget call two separate control methods. This wrapper never raises
        /// ClearedWidget itself; that event only arrives if the control fires it through the sink.
        /// </summary>
        public virtual void ClearBox()
        {
            if (ocx == null)
            {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("ClearBox", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            this.ocx.ClearBox();
        }
        
        public virtual void ClearWidget()
        {
            if (ocx == null)
            {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("ClearWidget", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            this.ocx.ClearWidget();
        }
        
        /// <summary>
        /// GetArgs and SetArgs call a get/set pair on the control; this class stores nothing
        /// between the two calls.
        /// </summary>
        public virtual System.Object GetArgs()
        {
            if (ocx == null)
            {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("GetArgs", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            System.Object p4_Cast = ((System.Object)(this.ocx.GetArgs()));
            return p4_Cast;
        }
        
        public virtual void SetArgs(System.Object args)
        {
            if (ocx == null)
            {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("SetArgs", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            this.ocx.SetArgs(args);
        }
        
        /// <summary>
        /// Returns object even though SetCustomIdentKey takes a string, so callers cannot rely on
        /// the compiler to type the value read back.
        /// </summary>
        public virtual System.Object GetCustomIdentKey()
        {
            if (ocx == null)
            {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("GetCustomIdentKey", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            System.Object p6_Cast = ((System.Object)(this.ocx.GetCustomIdentKey()));
            return p6_Cast;
        }
        
        public virtual void SetCustomIdentKey(string customKey)
        {
            if (ocx == null)
            {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("SetCustomIdentKey", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            this.ocx.SetCustomIdentKey(customKey);
        }
        
        /// <summary>
        /// Enable, Disable and IsEnabled act on the control's own state, not on the Enabled
        /// property inherited from Control; this class does not link the two.
        /// </summary>
        public virtual void Enable()
        {
            if (ocx == null)
            {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("Enable", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            this.ocx.Enable();
        }
        
        public virtual void Disable()
        {
            if (ocx == null)
            {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("Disable", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            this.ocx.Disable();
        }
        
        public virtual bool IsEnabled()
        {
            if (ocx == null)
            {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("IsEnabled", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            bool p2_Cast = ((bool)(this.ocx.IsEnabled()));
            return p2_Cast;
        }
        
        /// <summary>
        /// ShowWidget, HideWidget and IsHidden likewise go to the control and do not change the
        /// Visible property of this Windows Forms control.
        /// </summary>
        public virtual void ShowWidget()
        {
            if (ocx == null)
            {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("ShowWidget", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            this.ocx.ShowWidget();
        }
        
        public virtual void HideWidget()
        {
            if (ocx == null)
            {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("HideWidget", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            this.ocx.HideWidget();
        }
        
        public virtual bool IsHidden()
        {
            if (ocx == null)
            {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("IsHidden", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            bool p2_Cast = ((bool)(this.ocx.IsHidden()));
            return p2_Cast;
        }
        
        public virtual void SetDefaultWidgetText(string defaultText)
        {
            if (ocx == null)
            {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("SetDefaultWidgetText", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            this.ocx.SetDefaultWidgetText(defaultText);
        }
        
        public virtual void SetTooltip(string tooltip)
        {
            if (ocx == null)
            {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("SetTooltip", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            this.ocx.SetTooltip(tooltip);
        }
        
        /// <summary>
        /// SetFocus and HasFocus go to the control; the Focus method inherited from Control is a
        /// separate path that this class does not tie to them.
        /// </summary>
        public virtual void SetFocus(bool bHighlightText)
        {
            if (ocx == null)
            {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("SetFocus", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            this.ocx.SetFocus(bHighlightText);
        }
        
        public virtual bool HasFocus()
        {
            if (ocx == null)
            {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("HasFocus", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            bool p2_Cast = ((bool)(this.ocx.HasFocus()));
            return p2_Cast;
        }
        
        /// <summary>
        /// Returns whatever the control reports, typed as object. The wrapper does not convert it
        /// to an IntPtr, so a caller who needs a handle has to convert it.
        /// </summary>
        public virtual System.Object GetWnd()
        {
            if (ocx == null)
            {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("GetWnd", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            System.Object p2_Cast = ((System.Object)(this.ocx.GetWnd()));
            return p2_Cast;
        }
        
        /// <summary>
        /// GetWidth and SetWidth type the width as object, so its numeric type and units are the
        /// control's. They are independent of the Width property inherited from Control.
        /// </summary>
        public virtual System.Object GetWidth()
        {
            if (ocx == null)
            {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("GetWidth", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            System.Object p3_Cast = ((System.Object)(this.ocx.GetWidth()));
            return p3_Cast;
        }
        
        public virtual void SetWidth(System.Object newWidth)
        {
            if (ocx == null)
            {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("SetWidth", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            this.ocx.SetWidth(newWidth);
        }
        
        /// <summary>
        /// This setter and the three below each forward one string to the control; nothing here
        /// checks the string or keeps it.
        /// </summary>
        public virtual void SetLocalExchange(string localExchange)
        {
            if (ocx == null)
            {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("SetLocalExchange", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            this.ocx.SetLocalExchange(localExchange);
        }
        
        public virtual void SetControllerIDLookupFlag(string idLookupFlag)
        {
            if (ocx == null)
            {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("SetControllerIDLookupFlag", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            this.ocx.SetControllerIDLookupFlag(idLookupFlag);
        }
        
        public virtual void SetAppModelILTypeFlag(string ilTypeFlag)
        {
            if (ocx == null)
            {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("SetAppModelILTypeFlag", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            this.ocx.SetAppModelILTypeFlag(ilTypeFlag);
        }
        
        public virtual void SetAppModelILArgs(string ilArgs)
        {
            if (ocx == null)
            {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("SetAppModelILArgs", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            this.ocx.SetAppModelILArgs(ilArgs);
        }

        #endregion

        #region methods exposed from the ActiveX object not exposed by the base class

        /// <summary>
        /// Called by the base class when the underlying ActiveX control is created.  Sinks the events.
        /// </summary>
        protected override void CreateSink()
        {
            // Reads this.ocx, so it depends on AttachInterfaces having run first. The multicaster
            // is created before the cookie because the cookie registers that object with the
            // control's connection point for _DLorraNexEvents.
            try
            {
                this.eventMulticaster = new LorraNexEventMulticaster(this);
                this.cookie = new System.Windows.Forms.AxHost.ConnectionPointCookie(this.ocx, this.eventMulticaster, typeof(_DLorraNexEvents));
            }
            catch (System.Exception e1)
            {
                // Debug.Fail only acts in builds with DEBUG defined. In other builds a failed
                // connection passes silently: the methods still reach the control, but none of the
                // events below ever fire.
                System.Diagnostics.Debug.Fail("Unable to sink events: " + e1.ToString());
            }
        }

        /// <summary>
        /// Called by the base class if the underlying ActiveX control fails to be created.  Releases the event sinks.
        /// </summary>
        protected override void DetachSink()
        {
            try
            {
                // Ends the connection made in CreateSink so the control stops calling the
                // multicaster. If CreateSink never set cookie, the exception raised here is caught
                // below the same way as a failed Disconnect.
                this.cookie.Disconnect();
            }
            catch (System.Exception e1)
            {
                // As in CreateSink, only builds with DEBUG defined report the failure, and no
                // exception reaches the caller.
                System.Diagnostics.Debug.Fail("Unable to detach from events: " + e1.ToString());
            }
        }

        /// <summary>
        /// Called by the base class when the underlying ActiveX control is created to allow the wrapper to initialize itself.
        /// </summary>
        protected override void AttachInterfaces()
        {
            try
            {
                // Every wrapper method depends on this assignment. If the cast to _DLorraNex
                // fails, ocx stays null, and each call then throws InvalidActiveXStateException
                // instead of reaching the control.
                this.ocx = ((_DLorraNex)(this.GetOcx()));
            }
            catch (System.Exception e1)
            {
                System.Diagnostics.Debug.Fail("Unable to attach interfaces: " + e1.ToString());
            }
        }

        #endregion

        #region events exposed from the ActiveX which differ from the ones exposed by the base class

        /// <summary>
        /// Raised when the control reports a change of identifiers. It is the class's DefaultEvent,
        /// so it is the event the Windows Forms designer wires up by default.
        /// </summary>
        public event _DLorraNexEvents_IdentifierChangedEventHandler IdentifierChanged;

        /// <summary>
        /// Uses plain EventHandler because the control's ClearedWidget carries no arguments; the
        /// multicaster passes a fresh, empty EventArgs.
        /// </summary>
        public event System.EventHandler ClearedWidget;

        /// <summary>
        /// Handlers may set e.isValid; the multicaster copies the value left there back to the
        /// control after all handlers have run.
        /// </summary>
        public event _DLorraNexEvents_ValidateIdentEventHandler ValidateIdent;

        /// <summary>
        /// Handlers may set e.widgetHandlesAction; the final value goes back to the control through
        /// its ref parameter.
        /// </summary>
        public event _DLorraNexEvents_LookupBtnPressedEventHandler LookupBtnPressed;

        public event _DLorraNexEvents_UseMultipleIdsChangedEventHandler UseMultipleIdsChanged;

        /// <summary>
        /// ApiThreadStart and ApiThreadReturn each carry only a string from the control and return
        /// nothing to it.
        /// </summary>
        public event _DLorraNexEvents_ApiThreadStartEventHandler ApiThreadStart;

        public event _DLorraNexEvents_ApiThreadReturnEventHandler ApiThreadReturn;

        /// <summary>
        /// The Raise methods are internal so that the multicaster in this assembly can fire the
        /// events. Each checks for subscribers first, because invoking a null delegate would throw.
        /// With no handlers the call does nothing.
        /// </summary>
        internal void RaiseOnIdentifierChanged(object sender, _DLorraNexEvents_IdentifierChangedEvent e)
        {
            if ((this.IdentifierChanged != null))
            {
                // Handlers run one after another, synchronously, on the thread on which the
                // control called the sink.
                this.IdentifierChanged(sender, e);
            }
        }

        internal void RaiseOnClearedWidget(object sender, System.EventArgs e)
        {
            if ((this.ClearedWidget != null))
            {
                this.ClearedWidget(sender, e);
            }
        }

        /// <summary>
        /// All handlers share one event object, so a later handler sees, and can overwrite, the
        /// isValid set by an earlier one; the last value written is what goes back.
        /// </summary>
        internal void RaiseOnValidateIdent(object sender, _DLorraNexEvents_ValidateIdentEvent e)
        {
            if ((this.ValidateIdent != null))
            {
                this.ValidateIdent(sender, e);
            }
        }

        internal void RaiseOnLookupBtnPressed(object sender, _DLorraNexEvents_LookupBtnPressedEvent e)
        {
            if ((this.LookupBtnPressed != null))
            {
                this.LookupBtnPressed(sender, e);
            }
        }

        internal void RaiseOnUseMultipleIdsChanged(object sender, _DLorraNexEvents_UseMultipleIdsChangedEvent e)
        {
            if ((this.UseMultipleIdsChanged != null))
            {
                this.UseMultipleIdsChanged(sender, e);
            }
        }

        internal void RaiseOnApiThreadStart(object sender, _DLorraNexEvents_ApiThreadStartEvent e)
        {
            if ((this.ApiThreadStart != null))
            {
                this.ApiThreadStart(sender, e);
            }
        }

        /// <summary>
        /// Same pattern as RaiseOnApiThreadStart; the two are kept as separate events so handlers
        /// can tell start from return.
        /// </summary>
        internal void RaiseOnApiThreadReturn(object sender, _DLorraNexEvents_ApiThreadReturnEvent e)
        {
            if ((this.ApiThreadReturn != null))
            {
                this.ApiThreadReturn(sender, e);
            }
        }

        #endregion
    }
}

namespace BelreVo.Interop.LorraNex.Ax
{
    using System;
    using System.Runtime.InteropServices;

    /// <summary>
    ///_DLorraNex_IdentifierChangedEvent delegate.  This delegate is used for sinking events.
    /// </summary>
    public class _DLorraNexEvents_IdentifierChangedEvent
    {
        /// <summary>
        /// The array exactly as the control sent it. Its element type is set by the control, so
        /// handlers should check it before casting.
        /// </summary>
        public System.Array identifiers;

        public _DLorraNexEvents_IdentifierChangedEvent(System.Array identifiers)
        {
            this.identifiers = identifiers;
        }
    }

    /// <summary>
    ///_DLorraNex_ValidateIdentEvent delegate.  This delegate is used for sinking events.
    /// </summary>
    public class _DLorraNexEvents_ValidateIdentEvent
    {
        public string identToValidate;

        /// <summary>
        /// Starts with the value the control passed in. A handler replaces it to give its answer,
        /// and the multicaster's ValidateIdent writes whatever is here back to the control. It is
        /// typed object because the control's parameter is an untyped ref.
        /// </summary>
        public object isValid;

        public _DLorraNexEvents_ValidateIdentEvent(string identToValidate, object isValid)
        {
            this.identToValidate = identToValidate;
            this.isValid = isValid;
        }
    }

    /// <summary>
    ///_DLorraNex_LookupBtnPressedEvent delegate.  This delegate is used for sinking events.
    /// </summary>
    public class _DLorraNexEvents_LookupBtnPressedEvent
    {
        /// <summary>
        /// Makes the same round trip as isValid: handlers may set it, and the multicaster reads it
        /// back after the event and returns it to the control.
        /// </summary>
        public object widgetHandlesAction;

        public _DLorraNexEvents_LookupBtnPressedEvent(object widgetHandlesAction)
        {
            this.widgetHandlesAction = widgetHandlesAction;
        }
    }

    /// <summary>
    ///_DLorraNex_UseMultipleIdsChangedEvent delegate.  This delegate is used for sinking events.
    /// </summary>
    public class _DLorraNexEvents_UseMultipleIdsChangedEvent
    {
        /// <summary>
        /// Written with @ because checked is a C# keyword. It holds the raw byte from the control,
        /// not converted to bool, so handlers compare the byte themselves.
        /// </summary>
        public System.Byte @checked;

        public _DLorraNexEvents_UseMultipleIdsChangedEvent(System.Byte @checked)
        {
            this.@checked = @checked;
        }
    }

    /// <summary>
    ///_DLorraNex_ApiThreadStartEvent delegate.  This delegate is used for sinking events.
    /// </summary>
    public class _DLorraNexEvents_ApiThreadStartEvent
    {
        /// <summary>
        /// Text supplied by the control; ApiThreadReturn's event class has the same single field.
        /// </summary>
        public string apiThreadType;

        public _DLorraNexEvents_ApiThreadStartEvent(string apiThreadType)
        {
            this.apiThreadType = apiThreadType;
        }
    }

    /// <summary>
    ///_DLorraNex_ApiThreadReturnEvent delegate.  This delegate is used for sinking events.
    /// </summary>
    public class _DLorraNexEvents_ApiThreadReturnEvent
    {
        public string apiThreadType;

        public _DLorraNexEvents_ApiThreadReturnEvent(string apiThreadType)
        {
            this.apiThreadType = apiThreadType;
        }
    }

    /// <summary>
    ///This class contains the event sinks that are hooked up to the ActiveX control.
    /// </summary>
    [System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)]
    public class LorraNexEventMulticaster : _DLorraNexEvents
    {
        /// <summary>
        /// Back-reference to the wrapper. Every sink method calls into it and passes it as the
        /// sender, so handlers receive the LorraNex control rather than this multicaster.
        /// </summary>
        private LorraNex parent;
        
        /// <summary>
        /// Created in CreateSink with the wrapper itself. ClassInterfaceType.None means COM sees
        /// only the _DLorraNexEvents interface this class implements.
        /// </summary>
        public LorraNexEventMulticaster(LorraNex parent)
        {
            this.parent = parent;
        }

        /// <summary>
        /// The methods of this class are called by the control through the event interface. Their
        /// names and signatures must match _DLorraNexEvents, or the connection in CreateSink fails.
        /// </summary>
        public virtual void IdentifierChanged(System.Array identifiers)
        {
            // Wrap event arguments in delegate object
            _DLorraNexEvents_IdentifierChangedEvent e1 = new _DLorraNexEvents_IdentifierChangedEvent(identifiers);
            // The array reference is handed on without copying, so handlers see the same instance
            // the control sent.
            parent.RaiseOnIdentifierChanged(parent, e1);
        }
        
        public virtual void ClearedWidget()
        {
            // Wrap event arguments in delegate object
            System.EventArgs e1 = new System.EventArgs();
            // A new EventArgs is made on each call; handlers get no data either way.
            parent.RaiseOnClearedWidget(parent, e1);
        }
        
        /// <summary>
        /// The order is copy in, run the handlers, copy out. Example: the control passes isValid =
        /// false, a handler sets e.isValid = true, and the write-back below returns true to the
        /// control. With no handler, false goes back unchanged.
        /// </summary>
        public virtual void ValidateIdent(string identToValidate, ref object isValid)
        {
            // Wrap event arguments in delegate object
            _DLorraNexEvents_ValidateIdentEvent e1 = new _DLorraNexEvents_ValidateIdentEvent(identToValidate, isValid);
            parent.RaiseOnValidateIdent(parent, e1);
            // Without this write-back, the handlers' answer would stay in e1 and never reach the
            // control.
            isValid = e1.isValid;
        }
        
        /// <summary>
        /// Same copy-in, run, copy-out sequence as ValidateIdent, applied to widgetHandlesAction.
        /// </summary>
        public virtual void LookupBtnPressed(ref object widgetHandlesAction)
        {
            // Wrap event arguments in delegate object
            _DLorraNexEvents_LookupBtnPressedEvent e1 = new _DLorraNexEvents_LookupBtnPressedEvent(widgetHandlesAction);
            parent.RaiseOnLookupBtnPressed(parent, e1);
            // Whatever the last handler left in e1.widgetHandlesAction is what the control
            // receives.
            widgetHandlesAction = e1.widgetHandlesAction;
        }
        
        public virtual void UseMultipleIdsChanged(byte @checked)
        {
            // Wrap event arguments in delegate object
            _DLorraNexEvents_UseMultipleIdsChangedEvent e1 = new _DLorraNexEvents_UseMultipleIdsChangedEvent(@checked);
            // The byte is passed on untouched; only the wrapping object is new.
            parent.RaiseOnUseMultipleIdsChanged(parent, e1);
        }
        
        public virtual void ApiThreadStart(string apiThreadType)
        {
            // Wrap event arguments in delegate object
            _DLorraNexEvents_ApiThreadStartEvent e1 = new _DLorraNexEvents_ApiThreadStartEvent(apiThreadType);
            // ApiThreadStart and ApiThreadReturn wrap a single string the same way and return
            // nothing to the control.
            parent.RaiseOnApiThreadStart(parent, e1);
        }
        
        public virtual void ApiThreadReturn(string apiThreadType)
        {
            // Wrap event arguments in delegate object
            _DLorraNexEvents_ApiThreadReturnEvent e1 = new _DLorraNexEvents_ApiThreadReturnEvent(apiThreadType);
            parent.RaiseOnApiThreadReturn(parent, e1);
        }

    }
}
