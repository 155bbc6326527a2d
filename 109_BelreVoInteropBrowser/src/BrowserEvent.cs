/*
 * Declares the numeric codes a hosted browser control uses, namely actions, events, authentication
 * kinds, load targets and browse causes, together with the COM class that fronts the control.
 * BrowserClass is a COM import: its methods have no managed body, and the runtime forwards each
 * call to the COM object registered under the class GUID. Events come back through the
 * `_DBrowserEvents` source interface. Each method's DispId equals the ActionId value of the action
 * with the same name, so the enum and the class must stay numbered together.
 */
using System;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace BelreVo.Interop.Browser
{
    /// <summary>
    /// Identifies the actions that can be performed on a browser.
    /// </summary>
    public enum ActionId
    {
        /// <summary>
        /// The numbering starts at 1 and the later members count up from it, so BA_CUT is 2 and
        /// BA_REGISTER_PUBLIC_EVENT is 44. Inserting or reordering a member shifts every value
        /// after it and breaks the match with the DispIds in BrowserClass.
        /// </summary>
        BA_COPY = 1,
        BA_CUT,
        BA_DELETE,
        BA_EXECUTE,
        BA_GO_BACK,
        BA_GO_FORWARD,
        BA_LOAD_URL,
        BA_PASTE,
        BA_PRINT,
        BA_REDO,
        BA_REGISTER_FUNCTION,
        BA_RELOAD,
        BA_FORCE_RELOAD,
        BA_SELECT_ALL,
        BA_STOP_LOAD,
        BA_UNDO,
        BA_VIEW_SOURCE,
        /// <summary>
        /// BA_ZOOM_LEVEL works out to 18, between ViewSource (17) and LoadSourceString (19).
        /// </summary>
        BA_ZOOM_LEVEL,
        BA_LOAD_SOURCE_STRING,
        BA_SET_AUTHENTICATION,
        BA_CAN_GO_BACK,
        BA_CAN_GO_FORWARD,
        BA_LAUNCH_INSPECTOR,
        BA_REGISTER_PROPERTY,
        BA_FORCE_GARBAGE_COLLECTION,
        BA_ENABLE_FIND_FEATURE,
        BA_SHOW_FIND_DIALOG,
        BA_DISABLE_DOMAIN_WHITELISTING,
        BA_DISABLE_SECURE_WHITELISTING,
        BA_START_DOWNLOAD,
        BA_REGISTER_EVENT,
        /// <summary>
        /// This value is 32, the DispId of OnScreenPositionChanging.
        /// </summary>
        BA_SCREEN_POSITION_CHANGING,
        BA_DISABLE_JAVASCRIPT_API,
        BA_SET_FOCUS,
        BA_START_EVENT_TRACING,
        BA_END_EVENT_TRACING,
        BA_SET_WINDOW_POS_TO_ZERO,
        BA_WINDOW_WIDTH,
        BA_WINDOW_HEIGHT,
        /// <summary>
        /// This value is 40, the DispId of SetSize.
        /// </summary>
        BA_SET_SIZE,
        BA_ENABLE_FOCUS_STEAL_FEATURE,
        BA_ENABLE_ERROR_PAGE_LOAD_FEATURE,
        /// <summary>
        /// The two public registrations come last, at 43 and 44, matching RegisterPublicFunction
        /// and RegisterPublicEvent even though those methods sit beside RegisterFunction and
        /// RegisterEvent in the class.
        /// </summary>
        BA_REGISTER_PUBLIC_FUNCTION,
        BA_REGISTER_PUBLIC_EVENT
    }

    /// <summary>
    /// Specifies the kind of authentication a browser uses.
    /// </summary>
    public enum AuthType
    {
        /// <summary>
        /// Because the values start at 1, default(AuthType), which is 0, matches no named member.
        /// </summary>
        AUTH_OTP = 1,
        AUTH_BASIC,
        AUTH_NONE
    }

    /// <summary>
    /// Specifies where a browse request is loaded.
    /// </summary>
    public enum BrowseLoadBehavior
    {
        /// <summary>
        /// The explicit 0 makes LOAD_FORCE_INTERNAL the default value of a BrowseLoadBehavior
        /// field.
        /// </summary>
        LOAD_FORCE_INTERNAL = 0,
        LOAD_FORCE_EXTERNAL,
        LOAD_HTTP_DEFAULT
    }

    /// <summary>
    /// Specifies the ways in which a browse request was initiated.
    /// </summary>
    public enum BrowseType
    {
        /// <summary>
        /// The BACK or FORWARD keys were used.
        /// </summary>
        BT_BACK_FORWARD,
        /// <summary>
        /// A form was resubmitted (i.e. the user has pressed the refresh button and is asked if
        /// they wants to resubmit the form data).
        /// </summary>
        BT_FORM_RESUBMITTED,
        /// <summary>
        /// A form was submitted.
        /// </summary>
        BT_FORM_SUBMITTED,
        /// <summary>
        /// A link was clicked.
        /// </summary>
        BT_LINK_CLICKED,
        /// <summary>
        /// None of the above.
        /// </summary>
        BT_OTHER,
        /// <summary>
        /// The browser was told to reload.
        /// </summary>
        BT_RELOAD,
        /// <summary>
        /// The browser was told to force reload.
        /// </summary>
        BT_FORCE_RELOAD,
        /// <summary>
        /// The browser was told to redirect to oauth authorization url initated from a toolbox app.
        /// </summary>
        BT_OAUTH_REDIRECT
    }

    /// <summary>
    /// Identifies the events that a browser raises.
    /// </summary>
    public enum EventId
    {
        /// <summary>
        /// Event codes run from 1 up to BE_POST_TASK at 33, so 0 never names an event.
        /// </summary>
        BE_ADDRESS_CHANGED = 1,
        BE_BROWSE,
        BE_CONTEXT_MENU,
        BE_FOCUS_GAINED,
        BE_FUNCTION_CALLED,
        /// <summary>
        /// BE_PROMISE_FUNCTION_CALLED takes 6, which pushes BE_LOAD_ENDED and every later event one
        /// higher.
        /// </summary>
        BE_PROMISE_FUNCTION_CALLED,
        BE_LOAD_ENDED,
        BE_LOAD_FAILED,
        BE_LOAD_STARTED,
        BE_READY,
        BE_TITLE_CHANGED,
        BE_CONTEXT_MENU_EX,
        BE_JAVASCRIPT_CONSOLE_MESSAGE,
        BE_PRINT_OPTIONS,
        BE_CLOSE,
        BE_POPUP_CREATED,
        BE_DOWNLOAD_REQUESTED,
        BE_DOWNLOAD_STARTED,
        BE_STATUS_CHANGED,
        BE_NAV_STATE_CHANGED,
        BE_FOCUS_TAKEN,
        BE_FOCUS_SET,
        BE_CONTENTS_SIZE_CHANGED,
        BE_PROPERTY_GET,
        BE_PROPERTY_SET,
        BE_PROPERTY_GET_ASYNC,
        BE_PROPERTY_SET_ASYNC,
        BE_EVENT_GET,
        BE_EVENT_SET,
        BE_JS_CONTEXT_CREATED,
        BE_JS_CONTEXT_RELEASED,
        BE_AFTER_CREATED,
        /// <summary>
        /// BE_POST_TASK is the last and highest code, 33.
        /// </summary>
        BE_POST_TASK
    }

    /// <summary>
    /// Provides the methods and properties that let you control the events that a browser generates.
    /// </summary>
    [ComImport]
    [ComSourceInterfaces(typeof(_DBrowserEvents))]
    [Guid(@"9F06F4FC-3F23-4E71-89DF-93D60530F937")]
    [ClassInterface(ClassInterfaceType.None)]
    [TypeLibType(TypeLibTypeFlags.FCanCreate | TypeLibTypeFlags.FControl)]
    public partial class BrowserClass : _DBrowser, Browser, _DBrowserEvents_Event
    {
        /// <summary>
        /// The COM object resolves calls through DispIds rather than member order, so Copy at 1
        /// lines up with BA_COPY at 1.
        /// </summary>
        [DispId(1)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        public extern virtual void Copy();
        [DispId(2)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        public extern virtual void Cut();
        [DispId(3)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        public extern virtual void Delete();
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(4)]
        public extern virtual void Execute([MarshalAs(UnmanagedType.BStr)] string javaScript);
        [DispId(5)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        public extern virtual void GoBack();
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(6)]
        public extern virtual void GoForward();
        /// <summary>
        /// LoadUrl's postData and headers are marked Optional, so a COM caller may leave them out.
        /// Every string crosses the boundary as a BSTR.
        /// </summary>
        [DispId(7)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        public extern virtual void LoadUrl([MarshalAs(UnmanagedType.BStr)] string url, [MarshalAs(UnmanagedType.BStr)] [Optional] string postData, [MarshalAs(UnmanagedType.BStr)] [Optional] string headers);
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(8)]
        public extern virtual void Paste();
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(9)]
        public extern virtual void Print();
        [DispId(10)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        public extern virtual void Redo();
        /// <summary>
        /// RegisterFunction takes the function name first and the namespace second, as
        /// RegisterPublicFunction below does.
        /// </summary>
        [DispId(11)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        public extern virtual void RegisterFunction([MarshalAs(UnmanagedType.BStr)] string functionName, [MarshalAs(UnmanagedType.BStr)] string namespaceName);
        /// <summary>
        /// DispId 43 sits out of numeric order here. Only the DispId, not the position in source,
        /// decides which member a dispatch call reaches.
        /// </summary>
        [DispId(43)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        public extern virtual void RegisterPublicFunction([MarshalAs(UnmanagedType.BStr)] string functionName, [MarshalAs(UnmanagedType.BStr)] string namespaceName);
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(12)]
        public extern virtual void Reload();
        [DispId(13)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        public extern virtual void ForceReload();
        [DispId(14)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        public extern virtual void SelectAll();
        [DispId(15)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        public extern virtual void StopLoad();
        [DispId(16)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        public extern virtual void Undo();
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(17)]
        public extern virtual void ViewSource();
        [DispId(19)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        public extern virtual void LoadSourceString([MarshalAs(UnmanagedType.BStr)] string sourceString, [MarshalAs(UnmanagedType.BStr)] string target);
        /// <summary>
        /// The auth arguments travel as a SAFEARRAY of VARIANT, so the array may hold mixed element
        /// types. The AuthType enum crosses as its integer value, for example 2 for AUTH_BASIC.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(20)]
        public extern virtual void SetAuthentication(AuthType AuthType, [MarshalAs(UnmanagedType.SafeArray, SafeArraySubType=VarEnum.VT_VARIANT)] Array authArgs);
        [DispId(23)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        public extern virtual void LaunchInspector();
        /// <summary>
        /// RegisterProperty takes the same name and namespace pair as RegisterEvent, plus a
        /// PropertyAccessType.
        /// </summary>
        [DispId(24)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        public extern virtual void RegisterProperty([MarshalAs(UnmanagedType.BStr)] [In] string propertyName, [MarshalAs(UnmanagedType.BStr)] [In] string namespaceName, [In] PropertyAccessType PropertyAccessType);
        [DispId(25)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        public extern virtual void ForceGarbageCollection();
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(27)]
        public extern virtual void ShowFindDialog();
        /// <summary>
        /// The FHidden flag only hides this member in type library browsers. It does not stop calls
        /// through DispId 28.
        /// </summary>
        [TypeLibFunc(TypeLibFuncFlags.FHidden)]
        [DispId(28)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        public extern virtual void DisableDomainWhitelisting(bool disableWhitelisting);
        /// <summary>
        /// DisableSecureWhitelisting takes the next DispId, 29, after DisableDomainWhitelisting and
        /// accepts the same single bool.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(29)]
        public extern virtual void DisableSecureWhitelisting(bool disableWhitelisting);
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(30)]
        public extern virtual void StartDownload([MarshalAs(UnmanagedType.BStr)] [In] string url);
        [DispId(31)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        public extern virtual void RegisterEvent([MarshalAs(UnmanagedType.BStr)] [In] string eventName, [MarshalAs(UnmanagedType.BStr)] [In] string namespaceName);
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(44)]
        public extern virtual void RegisterPublicEvent([MarshalAs(UnmanagedType.BStr)] [In] string eventName, [MarshalAs(UnmanagedType.BStr)] [In] string namespaceName);
        /// <summary>
        /// The DispId is 32, which matches BA_SCREEN_POSITION_CHANGING.
        /// </summary>
        [DispId(32)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        public extern virtual void OnScreenPositionChanging();
        [DispId(33)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        public extern virtual void DisableJavascriptApi(bool DisableJavascriptApi);
        /// <summary>
        /// The parameter shares the method's name, so inside a caller's argument list it refers to
        /// the bool, not the method.
        /// </summary>
        [DispId(34)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        public extern virtual void SetFocus(bool SetFocus);
        /// <summary>
        /// The filters go as a SAFEARRAY of BSTR, and UnmanagedType.Struct on the object parameter
        /// marshals the callback as a VARIANT.
        /// </summary>
        [DispId(35)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        public extern virtual void StartEventTracing([MarshalAs(UnmanagedType.SafeArray, SafeArraySubType=VarEnum.VT_BSTR)] [In] Array filters, [MarshalAs(UnmanagedType.Struct)] [In] object _callback);
        /// <summary>
        /// EndEventTracing takes DispId 36, right after StartEventTracing, and passes a file name
        /// along with a callback marshaled the same way.
        /// </summary>
        [DispId(36)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        public extern virtual void EndEventTracing([MarshalAs(UnmanagedType.BStr)] [In] string filename, [MarshalAs(UnmanagedType.Struct)] [In] object _callback);
        /// <summary>
        /// DispId 37 matches BA_SET_WINDOW_POS_TO_ZERO.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(37)]
        public extern virtual void SetWindowPosToZero();
        /// <summary>
        /// The width and height go as two separate 32-bit ints, not as a size structure.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(40)]
        public extern virtual void SetSize([In] int width, [In] int height);
    }
}
