/*
 * Receives browser event callbacks through the _DBrowserEvents interface and forwards each one to
 * a matching public delegate field. Every method checks its own field and returns without doing
 * anything when that field is null, so an event with no handler is dropped. Handlers are attached
 * by assigning the fields directly, and the internal constructor starts with all of them empty and
 * the cookie at zero. Arguments pass straight through in the same order. Several ref parameters
 * are handed to the delegate as out, which makes the handler responsible for the value returned to
 * the caller.
 */
using System.Runtime.InteropServices;

namespace BelreVo.Interop.BrowserMp
{
    /// <summary>
    /// FHidden marks the type as hidden in the type library. ClassInterfaceType.None means no class
    /// interface is generated, so COM clients see the object only through the interfaces it
    /// implements.
    /// </summary>
    [TypeLibType(TypeLibTypeFlags.FHidden)]
    [ClassInterface(ClassInterfaceType.None)]
    public sealed class _DBrowserEvents_SinkHelper : _DBrowserEvents
    {
        /// <summary>
        /// There is one public delegate field per interface method. A field may hold a combined
        /// multicast delegate, in which case every handler runs in combination order, and for out
        /// or ref parameters the last handler's value is the one returned.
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
        /// The constructor sets this to zero, and no member of this class reads or changes it
        /// afterwards.
        /// </summary>
        public int m_dwCookie;

        /// <summary>
        /// Each callback follows the same shape: test the field, then invoke it with the received
        /// arguments; with no handler the call is a no-op.
        /// </summary>
        public void AddressChanged(string a)
        {
            if (m_AddressChangedDelegate != null)
            {
                m_AddressChangedDelegate(a);
            }
        }

        public void Browse(string a, string b, BrowseType c, ref bool d)
        {
            if (m_BrowseDelegate != null)
            {
                // d arrives by ref but is passed as out, so a handler must assign it and the
                // incoming value is never visible to it. With no handler, d goes back unchanged.
                m_BrowseDelegate(a, b, c, out d);
            }
        }

        public void ContextMenu(int a, int b)
        {
            if (m_ContextMenuDelegate != null)
            {
                m_ContextMenuDelegate(a, b);
            }
        }

        public void FocusGained()
        {
            if (m_FocusGainedDelegate != null)
            {
                m_FocusGainedDelegate();
            }
        }

        public void FunctionCalled(string a, string b, object c, ref object d, ref string e)
        {
            if (m_FunctionCalledDelegate != null)
            {
                // Both d and e go to the handler as out, so one callback returns two results and
                // the handler has to assign both.
                m_FunctionCalledDelegate(a, b, c, out d, out e);
            }
        }

        public void PromiseFunctionCalled(string a, string b, object c, object d, object e)
        {
            if (m_PromiseFunctionCalledDelegate != null)
            {
                m_PromiseFunctionCalledDelegate(a, b, c, d, e);
            }
        }

        public void LoadEnded(int a)
        {
            if (m_LoadEndedDelegate != null)
            {
                m_LoadEndedDelegate(a);
            }
        }

        public void LoadFailed(string a, int b)
        {
            if (m_LoadFailedDelegate != null)
            {
                m_LoadFailedDelegate(a, b);
            }
        }

        public void LoadStarted()
        {
            if (m_LoadStartedDelegate != null)
            {
                m_LoadStartedDelegate();
            }
        }

        public void TitleChanged(string a)
        {
            if (m_TitleChangedDelegate != null)
            {
                m_TitleChangedDelegate(a);
            }
        }

        public void ContextMenuEx(object a)
        {
            if (m_ContextMenuExDelegate != null)
            {
                m_ContextMenuExDelegate(a);
            }
        }

        public void JavaScriptConsoleMessage(int a, string b, string c, int d)
        {
            if (m_JavaScriptConsoleMessageDelegate != null)
            {
                m_JavaScriptConsoleMessageDelegate(a, b, c, d);
            }
        }

        /// <summary>
        /// All ten values are forwarded by ref rather than out, so a handler can read the incoming
        /// settings and change only some of them. For example, it can set c alone and leave the
        /// others as received.
        /// </summary>
        public void PrintOptions(ref PageOrientation a, ref PageType b, ref double c, ref double d, ref double e, ref double f, ref double g, ref double h, ref double i, ref double j)
        {
            if (m_PrintOptionsDelegate != null)
            {
                m_PrintOptionsDelegate(ref a, ref b, ref c, ref d, ref e, ref f, ref g, ref h, ref i, ref j);
            }
        }

        public void Close()
        {
            if (m_CloseDelegate != null)
            {
                m_CloseDelegate();
            }
        }

        /// <summary>
        /// The eleven arguments are forwarded in the same order with no checks, including the
        /// System.Array in k.
        /// </summary>
        public void PopupCreated(
            object a, int b, bool c, int d, bool e, int f, bool g, int h, bool i, bool j,
            System.Array k
        )
        {
            if (m_PopupCreatedDelegate != null)
            {
                m_PopupCreatedDelegate(a, b, c, d, e, f, g, h, i, j, k);
            }
        }

        public void DownloadStarted(object a, string b, ulong c, ref bool d)
        {
            if (m_DownloadStartedDelegate != null)
            {
                // Unlike Browse, d is forwarded by ref, so the handler sees the incoming value and
                // may leave it as it is. Without a handler the value goes back as received.
                m_DownloadStartedDelegate(a, b, c, ref d);
            }
        }

        public void StatusChanged(string a)
        {
            if (m_StatusChangedDelegate != null)
            {
                m_StatusChangedDelegate(a);
            }
        }

        public void NavStateChanged(bool a, bool b, bool c)
        {
            if (m_NavStateChangedDelegate != null)
            {
                m_NavStateChangedDelegate(a, b, c);
            }
        }

        public void FocusTaken(bool a)
        {
            if (m_FocusTakenDelegate != null)
            {
                m_FocusTakenDelegate(a);
            }
        }

        /// <summary>
        /// a is only input; b is forwarded as out, so the handler must assign it, and with no
        /// handler the caller gets back its own value.
        /// </summary>
        public void FocusSet(bool a, ref bool b)
        {
            if (m_FocusSetDelegate != null)
            {
                m_FocusSetDelegate(a, out b);
            }
        }

        public void ContentsSizeChanged(int a, int b)
        {
            if (m_ContentsSizeChangedDelegate != null)
            {
                m_ContentsSizeChangedDelegate(a, b);
            }
        }

        public void PropertyGet(string a, string b, ref object c)
        {
            if (m_PropertyGetDelegate != null)
            {
                // c is passed to the handler as out, so the handler has to produce the property
                // value. If the field is null, c is returned exactly as the caller sent it.
                m_PropertyGetDelegate(a, b, out c);
            }
        }

        public void PropertySet(string a, string b, object c)
        {
            if (m_PropertySetDelegate != null)
            {
                m_PropertySetDelegate(a, b, c);
            }
        }

        /// <summary>
        /// Nothing here is ref or out, so this callback returns no value through its parameters,
        /// unlike PropertyGet.
        /// </summary>
        public void AsyncPropertyGet(string a, string b, object c, object d)
        {
            if (m_AsyncPropertyGetDelegate != null)
            {
                m_AsyncPropertyGetDelegate(a, b, c, d);
            }
        }

        /// <summary>
        /// As with AsyncPropertyGet, all five arguments are inputs only.
        /// </summary>
        public void AsyncPropertySet(string a, string b, object c, object d, object e)
        {
            if (m_AsyncPropertySetDelegate != null)
            {
                m_AsyncPropertySetDelegate(a, b, c, d, e);
            }
        }

        public void EventGet(string a, string b, ref object c)
        {
            if (m_EventGetDelegate != null)
            {
                // Same pattern as PropertyGet: c goes to the handler as out and stays unchanged
                // when no handler is set.
                m_EventGetDelegate(a, b, out c);
            }
        }

        public void EventSet(string a, string b, object c)
        {
            if (m_EventSetDelegate != null)
            {
                m_EventSetDelegate(a, b, c);
            }
        }

        public void JSContextCreated()
        {
            if (m_JSContextCreatedDelegate != null)
            {
                m_JSContextCreatedDelegate();
            }
        }

        public void JSContextReleased()
        {
            if (m_JSContextReleasedDelegate != null)
            {
                m_JSContextReleasedDelegate();
            }
        }

        public void AfterCreated()
        {
            if (m_AfterCreatedDelegate != null)
            {
                m_AfterCreatedDelegate();
            }
        }

        /// <summary>
        /// Being internal, only code in this assembly can create a sink. Every field begins null,
        /// so every callback is a no-op until a handler is assigned.
        /// </summary>
        internal _DBrowserEvents_SinkHelper()
        {
            m_dwCookie = 0;

            m_AddressChangedDelegate = null;
            m_BrowseDelegate = null;
            m_ContextMenuDelegate = null;
            m_FocusGainedDelegate = null;
            m_FunctionCalledDelegate = null;
            m_PromiseFunctionCalledDelegate = null;
            m_LoadEndedDelegate = null;
            m_LoadFailedDelegate = null;
            m_LoadStartedDelegate = null;
            m_TitleChangedDelegate = null;
            m_ContextMenuExDelegate = null;
            m_JavaScriptConsoleMessageDelegate = null;
            m_PrintOptionsDelegate = null;
            m_CloseDelegate = null;
            m_PopupCreatedDelegate = null;
            m_DownloadStartedDelegate = null;
            m_StatusChangedDelegate = null;
            m_NavStateChangedDelegate = null;
            m_FocusTakenDelegate = null;
            m_FocusSetDelegate = null;
            m_ContentsSizeChangedDelegate = null;
            m_PropertyGetDelegate = null;
            m_PropertySetDelegate = null;
            m_AsyncPropertyGetDelegate = null;
            m_AsyncPropertySetDelegate = null;
            m_EventGetDelegate = null;
            m_EventSetDelegate = null;
            m_JSContextCreatedDelegate = null;
            m_JSContextReleasedDelegate = null;
            m_AfterCreatedDelegate = null;
        }
    }
}
