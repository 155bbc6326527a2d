/*
 * Turns calls arriving through the _DBrowserEvents interface into calls on ordinary .NET
 * delegates. Each interface method reads the one delegate field that matches it and, if that field
 * is set, invokes it with the same arguments in the same order; if it is null the call returns at
 * once and does nothing. Handlers are attached and detached by assigning the public fields
 * directly, so a handler can be swapped between any two calls. The constructor is internal, so
 * only code in this assembly can create an instance, and each one starts with every field empty.
 */
namespace BelreVo.Interop.Browser
{
    using System;
    using System.Runtime.InteropServices;

    /// <summary>
    /// ClassInterfaceType.None stops COM interop from generating a class interface, so COM sees
    /// this object only through the interfaces it implements, here _DBrowserEvents.
    /// TypeLibTypeFlags.FHidden marks the type as hidden in a type library.
    /// </summary>
    [ClassInterface(ClassInterfaceType.None), TypeLibType(TypeLibTypeFlags.FHidden)]
    public sealed class _DBrowserEvents_SinkHelper : _DBrowserEvents
    {
        /// <summary>
        /// The constructor sets this int to zero, and nothing in this class reads or changes it
        /// afterwards. Any other value is written by code that holds the instance.
        /// </summary>
        public int m_dwCookie;
        /// <summary>
        /// There is one delegate field per interface method, and a null field makes that method a
        /// no-op. Combining handlers with += builds a multicast chain; when a method hands data
        /// back through ref or out, each handler writes the same variable, so the caller sees the
        /// value left by the last handler in the chain.
        /// </summary>
        public _DBrowserEvents_AddressChangedEventHandler m_AddressChangedDelegate;
        public _DBrowserEvents_BrowseEventHandler m_BrowseDelegate;
        public _DBrowserEvents_ContextMenuEventHandler m_ContextMenuDelegate;
        public _DBrowserEvents_FocusGainedEventHandler m_FocusGainedDelegate;
        public _DBrowserEvents_FunctionCalledEventHandler m_FunctionCalledDelegate;
        public _DBrowserEvents_PromiseFunctionCalledEventHandler m_PromiseFunctionCalledDelegate;
        public _DBrowserEvents_LoadEndedEventHandler m_LoadEndedDelegate;
        public _DBrowserEvents_LoadFailedEventHandler m_LoadFailedDelegate;
        public _DBrowserEvents_LoadStartedEventHandler m_LoadStartedDelegate;
        public _DBrowserEvents_TitleChangedEventHandler m_TitleChangedDelegate;
        public _DBrowserEvents_ContextMenuExEventHandler m_ContextMenuExDelegate;
        public _DBrowserEvents_JavaScriptConsoleMessageEventHandler m_JavaScriptConsoleMessageDelegate;
        public _DBrowserEvents_PrintOptionsEventHandler m_PrintOptionsDelegate;
        public _DBrowserEvents_CloseEventHandler m_CloseDelegate;
        public _DBrowserEvents_PopupCreatedEventHandler m_PopupCreatedDelegate;
        public _DBrowserEvents_DownloadStartedEventHandler m_DownloadStartedDelegate;
        public _DBrowserEvents_StatusChangedEventHandler m_StatusChangedDelegate;
        public _DBrowserEvents_NavStateChangedEventHandler m_NavStateChangedDelegate;
        public _DBrowserEvents_FocusTakenEventHandler m_FocusTakenDelegate;
        public _DBrowserEvents_FocusSetEventHandler m_FocusSetDelegate;
        public _DBrowserEvents_ContentsSizeChangedEventHandler m_ContentsSizeChangedDelegate;
        public _DBrowserEvents_PropertyGetEventHandler m_PropertyGetDelegate;
        public _DBrowserEvents_PropertySetEventHandler m_PropertySetDelegate;
        public _DBrowserEvents_AsyncPropertyGetEventHandler m_AsyncPropertyGetDelegate;
        public _DBrowserEvents_AsyncPropertySetEventHandler m_AsyncPropertySetDelegate;
        public _DBrowserEvents_EventGetEventHandler m_EventGetDelegate;
        public _DBrowserEvents_EventSetEventHandler m_EventSetDelegate;
        public _DBrowserEvents_JSContextCreatedEventHandler m_JSContextCreatedDelegate;
        public _DBrowserEvents_JSContextReleasedEventHandler m_JSContextReleasedDelegate;
        public _DBrowserEvents_AfterCreatedEventHandler m_AfterCreatedDelegate;

        /// <summary>
        /// With no handler assigned, AddressChanged("x") returns without effect; with one assigned,
        /// the handler receives "x" unchanged.
        /// </summary>
        public void AddressChanged(string a)
        {
            if ((this.m_AddressChangedDelegate != null))
            {
                this.m_AddressChangedDelegate(a);
            }
        }

        /// <summary>
        /// The interface takes d by ref, but the delegate takes it as out. The handler therefore
        /// cannot read the value the caller placed in d and must assign d before it returns. When
        /// no handler is set, d goes back holding the caller's value.
        /// </summary>
        public void Browse(string a, string b, BelreVo.Interop.Browser.BrowseType c, ref bool d)
        {
            if ((this.m_BrowseDelegate != null))
            {
                this.m_BrowseDelegate(a, b, c, out d);
            }
        }

        public void ContextMenu(int a, int b)
        {
            if ((this.m_ContextMenuDelegate != null))
            {
                this.m_ContextMenuDelegate(a, b);
            }
        }

        public void FocusGained()
        {
            if ((this.m_FocusGainedDelegate != null))
            {
                this.m_FocusGainedDelegate();
            }
        }

        /// <summary>
        /// Like Browse, d and e arrive by ref but go to the handler as out, so the handler must
        /// assign both. Without a handler, both keep whatever the caller passed in.
        /// </summary>
        public void FunctionCalled(string a, string b, object c, ref object d, ref string e)
        {
            if ((this.m_FunctionCalledDelegate != null))
            {
                this.m_FunctionCalledDelegate(a, b, c, out d, out e);
            }
        }

        /// <summary>
        /// All five arguments are passed by value, so nothing flows back to the caller through this
        /// method, whatever the handler does.
        /// </summary>
        public void PromiseFunctionCalled(string a, string b, object c, object d, object e)
        {
            if ((this.m_PromiseFunctionCalledDelegate != null))
            {
                this.m_PromiseFunctionCalledDelegate(a, b, c, d, e);
            }
        }

        public void LoadEnded(int a)
        {
            if ((this.m_LoadEndedDelegate != null))
            {
                this.m_LoadEndedDelegate(a);
            }
        }

        public void LoadFailed(string a, int b)
        {
            if ((this.m_LoadFailedDelegate != null))
            {
                this.m_LoadFailedDelegate(a, b);
            }
        }

        public void LoadStarted()
        {
            if ((this.m_LoadStartedDelegate != null))
            {
                this.m_LoadStartedDelegate();
            }
        }

        public void TitleChanged(string a)
        {
            if ((this.m_TitleChangedDelegate != null))
            {
                this.m_TitleChangedDelegate(a);
            }
        }

        public void ContextMenuEx(object a)
        {
            if ((this.m_ContextMenuExDelegate != null))
            {
                this.m_ContextMenuExDelegate(a);
            }
        }

        public void JavaScriptConsoleMessage(int a, string b, string c, int d)
        {
            if ((this.m_JavaScriptConsoleMessageDelegate != null))
            {
                this.m_JavaScriptConsoleMessageDelegate(a, b, c, d);
            }
        }

        /// <summary>
        /// All ten parameters stay ref on both sides, so the handler sees the incoming values and
        /// can change any subset of them. Values it leaves alone go back unchanged, and with no
        /// handler all ten return exactly as received.
        /// </summary>
        public void PrintOptions(ref PageOrientation a, ref PageType b, ref double c, ref double d, ref double e, ref double f, ref double g, ref double h, ref double i, ref double j)
        {
            if ((this.m_PrintOptionsDelegate != null))
            {
                this.m_PrintOptionsDelegate(ref a, ref b, ref c, ref d, ref e, ref f, ref g, ref h, ref i, ref j);
            }
        }

        public void Close()
        {
            if ((this.m_CloseDelegate != null))
            {
                this.m_CloseDelegate();
            }
        }

        /// <summary>
        /// The eleven arguments are forwarded by value in their declared order, ending with the
        /// System.Array, so no value comes back to the caller through these parameters.
        /// </summary>
        public void PopupCreated(object a, int b, bool c, int d, bool e, int f, bool g, int h, bool i, bool j, System.Array k)
        {
            if ((this.m_PopupCreatedDelegate != null))
            {
                this.m_PopupCreatedDelegate(a, b, c, d, e, f, g, h, i, j, k);
            }
        }

        /// <summary>
        /// Unlike Browse and FocusSet, d is forwarded as ref here, so the handler can read the
        /// caller's incoming flag before deciding whether to overwrite it.
        /// </summary>
        public void DownloadStarted(object a, string b, ulong c, ref bool d)
        {
            if ((this.m_DownloadStartedDelegate != null))
            {
                this.m_DownloadStartedDelegate(a, b, c, ref d);
            }
        }

        public void StatusChanged(string a)
        {
            if ((this.m_StatusChangedDelegate != null))
            {
                this.m_StatusChangedDelegate(a);
            }
        }

        public void NavStateChanged(bool a, bool b, bool c)
        {
            if ((this.m_NavStateChangedDelegate != null))
            {
                this.m_NavStateChangedDelegate(a, b, c);
            }
        }

        public void FocusTaken(bool a)
        {
            if ((this.m_FocusTakenDelegate != null))
            {
                this.m_FocusTakenDelegate(a);
            }
        }

        /// <summary>
        /// As in Browse, b is ref on the interface and out on the delegate, so a handler must
        /// assign it, and a null field leaves b as the caller set it.
        /// </summary>
        public void FocusSet(bool a, ref bool b)
        {
            if ((this.m_FocusSetDelegate != null))
            {
                this.m_FocusSetDelegate(a, out b);
            }
        }

        public void ContentsSizeChanged(int a, int b)
        {
            if ((this.m_ContentsSizeChangedDelegate != null))
            {
                this.m_ContentsSizeChangedDelegate(a, b);
            }
        }

        /// <summary>
        /// c becomes out for the handler, which must assign it. With no handler, c returns holding
        /// whatever the caller supplied.
        /// </summary>
        public void PropertyGet(string a, string b, ref object c)
        {
            if ((this.m_PropertyGetDelegate != null))
            {
                this.m_PropertyGetDelegate(a, b, out c);
            }
        }

        public void PropertySet(string a, string b, object c)
        {
            if ((this.m_PropertySetDelegate != null))
            {
                this.m_PropertySetDelegate(a, b, c);
            }
        }

        /// <summary>
        /// Both object arguments are forwarded by value, so any result has to travel through them
        /// as objects, not through a ref parameter.
        /// </summary>
        public void AsyncPropertyGet(string a, string b, object c, object d)
        {
            if ((this.m_AsyncPropertyGetDelegate != null))
            {
                this.m_AsyncPropertyGetDelegate(a, b, c, d);
            }
        }

        /// <summary>
        /// This forwards five by-value arguments the same way as AsyncPropertyGet, adding one more
        /// object, so nothing returns through the parameters.
        /// </summary>
        public void AsyncPropertySet(string a, string b, object c, object d, object e)
        {
            if ((this.m_AsyncPropertySetDelegate != null))
            {
                this.m_AsyncPropertySetDelegate(a, b, c, d, e);
            }
        }

        /// <summary>
        /// This has the same shape as PropertyGet: c is ref on the interface but out on the
        /// delegate.
        /// </summary>
        public void EventGet(string a, string b, ref object c)
        {
            if ((this.m_EventGetDelegate != null))
            {
                this.m_EventGetDelegate(a, b, out c);
            }
        }

        /// <summary>
        /// This has the same shape as PropertySet: three by-value arguments and no value handed
        /// back.
        /// </summary>
        public void EventSet(string a, string b, object c)
        {
            if ((this.m_EventSetDelegate != null))
            {
                this.m_EventSetDelegate(a, b, c);
            }
        }

        public void JSContextCreated()
        {
            if ((this.m_JSContextCreatedDelegate != null))
            {
                this.m_JSContextCreatedDelegate();
            }
        }

        public void JSContextReleased()
        {
            if ((this.m_JSContextReleasedDelegate != null))
            {
                this.m_JSContextReleasedDelegate();
            }
        }

        public void AfterCreated()
        {
            if ((this.m_AfterCreatedDelegate != null))
            {
                this.m_AfterCreatedDelegate();
            }
        }

        /// <summary>
        /// The explicit zero and nulls match the defaults the runtime already gives fields, so a
        /// new instance acts as a no-op for every interface method until fields are assigned.
        /// </summary>
        internal _DBrowserEvents_SinkHelper()
        {
            this.m_dwCookie = 0;
            this.m_AddressChangedDelegate = null;
            this.m_BrowseDelegate = null;
            this.m_ContextMenuDelegate = null;
            this.m_FocusGainedDelegate = null;
            this.m_FunctionCalledDelegate = null;
            this.m_PromiseFunctionCalledDelegate = null;
            this.m_LoadEndedDelegate = null;
            this.m_LoadFailedDelegate = null;
            this.m_LoadStartedDelegate = null;
            this.m_TitleChangedDelegate = null;
            this.m_ContextMenuExDelegate = null;
            this.m_JavaScriptConsoleMessageDelegate = null;
            this.m_PrintOptionsDelegate = null;
            this.m_CloseDelegate = null;
            this.m_PopupCreatedDelegate = null;
            this.m_DownloadStartedDelegate = null;
            this.m_StatusChangedDelegate = null;
            this.m_NavStateChangedDelegate = null;
            this.m_FocusTakenDelegate = null;
            this.m_FocusSetDelegate = null;
            this.m_ContentsSizeChangedDelegate = null;
            this.m_PropertyGetDelegate = null;
            this.m_PropertySetDelegate = null;
            this.m_AsyncPropertyGetDelegate = null;
            this.m_AsyncPropertySetDelegate = null;
            this.m_EventGetDelegate = null;
            this.m_EventSetDelegate = null;
            this.m_JSContextCreatedDelegate = null;
            this.m_JSContextReleasedDelegate = null;
            this.m_AfterCreatedDelegate = null;
        }
    }
}
