/*
 * Turns a native browser control's COM event callbacks into .NET events and declares the COM types
 * and enums used to drive that control. Each AxBrowserMpEventMulticaster method is a callback from
 * the control. It packs its arguments into an args object and passes it to the matching RaiseOn
 * method of the owning AxBrowserMp, with the owner as sender. For ref parameters it then copies
 * the fields the handlers may have changed back out, so the native caller sees them. The args
 * classes are plain holders with public fields, and some start empty and are filled only by
 * handlers, while BrowserMpClass forwards its method calls to the native object by dispatch id.
 */
namespace BelreVo.Interop.BrowserMp.Ax {
    using System;
    using System.Runtime.InteropServices;

    /// <summary>
    /// Carries only the direction flag; FocusTaken reads nothing back from it, so a handler cannot
    /// change the outcome through this object.
    /// </summary>
    public class _DBrowserEvents_FocusTakenEvent {

        public bool reverse;

        public _DBrowserEvents_FocusTakenEvent(System.Boolean reverse) {
            this.reverse = reverse;
        }
    }

    public class _DBrowserEvents_FocusSetEvent {

        public bool isWidget;

        /// <summary>
        /// Not a constructor argument, so it starts at the bool default false; only a handler
        /// setting it to true changes what FocusSet returns.
        /// </summary>
        public bool cancel;

        public _DBrowserEvents_FocusSetEvent(System.Boolean isWidget) {
            this.isWidget = isWidget;
        }
    }

    /// <summary>
    /// The size is a report only: ContentsSizeChanged reads nothing back after raising, so changing
    /// width or height in a handler has no effect on the control.
    /// </summary>
    public class _DBrowserEvents_ContentsSizeChangedEvent {

        public int width;

        public int height;

        public _DBrowserEvents_ContentsSizeChangedEvent(System.Int32 width, System.Int32 height) {
            this.width = width;
            this.height = height;
        }
    }

    public class _DBrowserEvents_PropertyGetEvent {

        public string propertyName;

        public string namespaceName;

        /// <summary>
        /// The reply slot: the constructor leaves it null, and PropertyGet copies out whatever a
        /// handler stores here.
        /// </summary>
        public object propertyValue;

        public _DBrowserEvents_PropertyGetEvent(System.String propertyName, System.String namespaceName) {
            this.propertyName = propertyName;
            this.namespaceName = namespaceName;
        }
    }

    /// <summary>
    /// Unlike the get case, propertyValue arrives already filled from the script side, and
    /// PropertySet reads nothing back, so this object only notifies.
    /// </summary>
    public class _DBrowserEvents_PropertySetEvent {

        public string propertyName;

        public string namespaceName;

        public object propertyValue;

        public _DBrowserEvents_PropertySetEvent(System.String propertyName, System.String namespaceName, object propertyValue) {
            this.propertyName = propertyName;
            this.namespaceName = namespaceName;
            this.propertyValue = propertyValue;
        }
    }

    /// <summary>
    /// Both callbacks are held as untyped objects; AsyncPropertyGet returns as soon as the handlers
    /// finish and reads no field back, so any answer can only travel through successCallback or
    /// failCallback.
    /// </summary>
    public class _DBrowserEvents_AsyncPropertyGetEvent {

        public string propertyName;

        public string namespaceName;

        public object successCallback;

        public object failCallback;

        public _DBrowserEvents_AsyncPropertyGetEvent(System.String propertyName, System.String namespaceName, object successCallback, object failCallback) {
            this.propertyName = propertyName;
            this.namespaceName = namespaceName;
            this.successCallback = successCallback;
            this.failCallback = failCallback;
        }
    }

    /// <summary>
    /// Same shape as the asynchronous get plus the value to store; no field is read back after
    /// raising, so success or failure is reported only through the two callback objects.
    /// </summary>
    public class _DBrowserEvents_AsyncPropertySetEvent {

        public string propertyName;

        public string namespaceName;

        public object propertyValue;

        public object successCallback;

        public object failCallback;

        public _DBrowserEvents_AsyncPropertySetEvent(System.String propertyName, System.String namespaceName, object propertyValue, object successCallback, object failCallback) {
            this.propertyName = propertyName;
            this.namespaceName = namespaceName;
            this.propertyValue = propertyValue;
            this.successCallback = successCallback;
            this.failCallback = failCallback;
        }
    }

    public class _DBrowserEvents_EventGetEvent {

        public string eventName;

        public string namespaceName;

        /// <summary>
        /// Starts null and is the reply that EventGet copies out; it stays null when no handler
        /// assigns it.
        /// </summary>
        public object eventCallback;

        public _DBrowserEvents_EventGetEvent(System.String eventName, System.String namespaceName) {
            this.eventName = eventName;
            this.namespaceName = namespaceName;
        }
    }

    /// <summary>
    /// Hands handlers the callback object supplied from the script side; EventSet reads no field
    /// back afterwards.
    /// </summary>
    public class _DBrowserEvents_EventSetEvent {

        public string eventName;

        public string namespaceName;

        public object eventCallback;

        public _DBrowserEvents_EventSetEvent(System.String eventName, System.String namespaceName, object eventCallback) {
            this.eventName = eventName;
            this.namespaceName = namespaceName;
            this.eventCallback = eventCallback;
        }
    }

    /// <summary>
    /// ClassInterfaceType.None gives this class no generated class interface, so COM callers reach
    /// it only through _DBrowserEvents, and the compiler requires a public method here for each
    /// member of that interface.
    /// </summary>
    [System.Runtime.InteropServices.ClassInterfaceAttribute(ClassInterfaceType.None)]
    public class AxBrowserMpEventMulticaster : _DBrowserEvents {

        /// <summary>
        /// The owning control; every callback forwards to one of its RaiseOn methods and passes it
        /// as the sender. It is set once in the constructor and not checked for null, so a null
        /// owner makes each callback throw.
        /// </summary>
        private AxBrowserMp parent;

        public AxBrowserMpEventMulticaster(AxBrowserMp parent) {
            this.parent = parent;
        }

        public virtual void AddressChanged(string url) {
            _DBrowserEvents_AddressChangedEvent e = new _DBrowserEvents_AddressChangedEvent(url);
            this.parent.RaiseOnAddressChanged(this.parent, e);
        }

        /// <summary>
        /// The incoming value of cancel is not given to the args object; after RaiseOnBrowse
        /// returns, e.cancel overwrites the native caller's flag, so the navigation is stopped only
        /// if the handlers leave e.cancel true.
        /// </summary>
        public virtual void Browse(string url, string postData, BrowseType type, ref bool cancel) {
            _DBrowserEvents_BrowseEvent e = new _DBrowserEvents_BrowseEvent(url, postData, type);
            this.parent.RaiseOnBrowse(this.parent, e);
            cancel = e.cancel;
        }

        /// <summary>
        /// Handlers receive only the coordinates and nothing is returned, whereas ContextMenuEx
        /// passes an untyped context object instead.
        /// </summary>
        public virtual void ContextMenu(int x, int y) {
            _DBrowserEvents_ContextMenuEvent e = new _DBrowserEvents_ContextMenuEvent(x, y);
            this.parent.RaiseOnContextMenuEvent(this.parent, e);
        }

        /// <summary>
        /// Callbacks with no payload, here and in LoadStarted, Close, the two JS context methods
        /// and AfterCreated, each build a new empty EventArgs per call.
        /// </summary>
        public virtual void FocusGained() {
            System.EventArgs e = new System.EventArgs();
            this.parent.RaiseOnFocusGained(this.parent, e);
        }

        /// <summary>
        /// A two-way call from script: after the handlers run, e.result and e.exception are copied
        /// into the ref parameters, which is how a handler returns a value or an error text. Both
        /// are written back even when no handler touched them.
        /// </summary>
        public virtual void FunctionCalled(string functionName, string namespaceName, object arguments, ref object result, ref string exception) {
            _DBrowserEvents_FunctionCalledEvent e = new _DBrowserEvents_FunctionCalledEvent(functionName, namespaceName, arguments);
            this.parent.RaiseOnFunctionCalled(this.parent, e);
            result = e.result;
            exception = e.exception;
        }

        /// <summary>
        /// Nothing is copied back here; any answer to the promise must go through the success or
        /// failure objects carried in the args.
        /// </summary>
        public virtual void PromiseFunctionCalled(string functionName, string namespaceName, object arguments, object success, object failure) {
            _DBrowserEvents_PromiseFunctionCalledEvent e = new _DBrowserEvents_PromiseFunctionCalledEvent(functionName, namespaceName, arguments, success, failure);
            this.parent.RaiseOnPromiseFunctionCalled(this.parent, e);
        }

        public virtual void LoadEnded(int status) {
            _DBrowserEvents_LoadEndedEvent e = new _DBrowserEvents_LoadEndedEvent(status);
            this.parent.RaiseOnLoadEnded(this.parent, e);
        }

        public virtual void LoadFailed(string url, int errorCode) {
            _DBrowserEvents_LoadFailedEvent e = new _DBrowserEvents_LoadFailedEvent(url, errorCode);
            this.parent.RaiseOnLoadFailed(this.parent, e);
        }

        public virtual void LoadStarted() {
            System.EventArgs e = new System.EventArgs();
            this.parent.RaiseOnLoadStarted(this.parent, e);
        }

        public virtual void TitleChanged(string title) {
            _DBrowserEvents_TitleChangedEvent e = new _DBrowserEvents_TitleChangedEvent(title);
            this.parent.RaiseOnTitleChanged(this.parent, e);
        }

        public virtual void ContextMenuEx(object context) {
            _DBrowserEvents_ContextMenuExEvent e = new _DBrowserEvents_ContextMenuExEvent(context);
            this.parent.RaiseOnContextMenuEx(this.parent, e);
        }

        public virtual void JavaScriptConsoleMessage(int level, string message, string sourceString, int line) {
            _DBrowserEvents_JavaScriptConsoleMessageEvent e = new _DBrowserEvents_JavaScriptConsoleMessageEvent(level, message, sourceString, line);
            this.parent.RaiseOnJavaScriptConsoleMessage(this.parent, e);
        }

        /// <summary>
        /// Lets handlers change the print setup before printing. All ten values go into the args
        /// object, and after RaiseOnPrintOptions each ref parameter is overwritten from the field
        /// of the same name. For example, a handler that sets e.orientation to
        /// PageOrientation.LANDSCAPE changes the orientation the native side reads after this
        /// method returns.
        /// </summary>
        public virtual void PrintOptions(ref PageOrientation orientation, ref PageType type, ref double length, ref double width, ref double leftMargin, ref double topMargin, ref double rightMargin, ref double bottomMargin, ref double headerMargin, ref double footerMargin) {
            _DBrowserEvents_PrintOptionsEvent e = new _DBrowserEvents_PrintOptionsEvent(orientation, type, length, width, leftMargin, topMargin, rightMargin, bottomMargin, headerMargin, footerMargin);
            this.parent.RaiseOnPrintOptions(this.parent, e);
            orientation = e.orientation;
            type = e.type;
            length = e.length;
            width = e.width;
            leftMargin = e.leftMargin;
            topMargin = e.topMargin;
            rightMargin = e.rightMargin;
            bottomMargin = e.bottomMargin;
            headerMargin = e.headerMargin;
            footerMargin = e.footerMargin;
        }

        public virtual void Close() {
            System.EventArgs e = new System.EventArgs();
            this.parent.RaiseOnClose(this.parent, e);
        }

        /// <summary>
        /// Each position and size value is paired with a flag saying whether it was supplied; all
        /// eleven values go to the handlers, and none is read back.
        /// </summary>
        public virtual void PopupCreated(object popupBrowser, int x, bool xSet, int y, bool ySet, int width, bool widthSet, int height, bool heightSet, bool isPopup, Array additionalFeatures) {
            _DBrowserEvents_PopupCreatedEvent e = new _DBrowserEvents_PopupCreatedEvent(popupBrowser, x, xSet, y, ySet, width, widthSet, height, heightSet, isPopup, additionalFeatures);
            this.parent.RaiseOnPopupCreated(this.parent, e);
        }

        /// <summary>
        /// Unlike Browse and FocusSet, the incoming cancel is passed to the args constructor;
        /// e.cancel is still copied back afterwards, so the handlers' final setting decides whether
        /// the download proceeds.
        /// </summary>
        public virtual void DownloadStarted(object downloader, string serverFilename, ulong serverFileSize, ref bool cancel) {
            _DBrowserEvents_DownloadStartedEvent e = new _DBrowserEvents_DownloadStartedEvent(downloader, serverFilename, serverFileSize, cancel);
            this.parent.RaiseOnDownloadStarted(this.parent, e);
            cancel = e.cancel;
        }

        public virtual void StatusChanged(string text) {
            _DBrowserEvents_StatusChangedEvent e = new _DBrowserEvents_StatusChangedEvent(text);
            this.parent.RaiseOnStatusChanged(this.parent, e);
        }

        public virtual void NavStateChanged(bool canGoBack, bool canGoForward, bool isLoading) {
            _DBrowserEvents_NavStateChangedEvent e = new _DBrowserEvents_NavStateChangedEvent(canGoBack, canGoForward, isLoading);
            this.parent.RaiseOnNavStateChanged(this.parent, e);
        }

        public virtual void FocusTaken(bool reverse) {
            _DBrowserEvents_FocusTakenEvent e = new _DBrowserEvents_FocusTakenEvent(reverse);
            this.parent.RaiseOnFocusTaken(this.parent, e);
        }

        /// <summary>
        /// The incoming cancel never reaches the handlers and is overwritten with e.cancel, so
        /// focus is refused only when a handler sets it to true.
        /// </summary>
        public virtual void FocusSet(bool isWidget, ref bool cancel) {
            _DBrowserEvents_FocusSetEvent e = new _DBrowserEvents_FocusSetEvent(isWidget);
            this.parent.RaiseOnFocusSet(this.parent, e);
            cancel = e.cancel;
        }

        public virtual void ContentsSizeChanged(int width, int height) {
            _DBrowserEvents_ContentsSizeChangedEvent e = new _DBrowserEvents_ContentsSizeChangedEvent(width, height);
            this.parent.RaiseOnContentsSizeChanged(this.parent, e);
        }

        /// <summary>
        /// A synchronous property read from script: the reply is whatever e.propertyValue holds
        /// once RaiseOnPropertyGet returns, which is null if no handler set it.
        /// </summary>
        public virtual void PropertyGet(string propertyName, string namespaceName, ref object propertyValue) {
            _DBrowserEvents_PropertyGetEvent e = new _DBrowserEvents_PropertyGetEvent(propertyName, namespaceName);
            this.parent.RaiseOnPropertyGet(this.parent, e);
            propertyValue = e.propertyValue;
        }

        /// <summary>
        /// No value is read back, so a handler cannot reject or alter the assignment through this
        /// call.
        /// </summary>
        public virtual void PropertySet(string propertyName, string namespaceName, object propertyValue) {
            _DBrowserEvents_PropertySetEvent e = new _DBrowserEvents_PropertySetEvent(propertyName, namespaceName, propertyValue);
            this.parent.RaiseOnPropertySet(this.parent, e);
        }

        public virtual void AsyncPropertyGet(string propertyName, string namespaceName, object successCallback, object failCallback) {
            _DBrowserEvents_AsyncPropertyGetEvent e = new _DBrowserEvents_AsyncPropertyGetEvent(propertyName, namespaceName, successCallback, failCallback);
            this.parent.RaiseOnAsyncPropertyGet(this.parent, e);
        }

        public virtual void AsyncPropertySet(string propertyName, string namespaceName, object propertyValue, object successCallback, object failCallback) {
            _DBrowserEvents_AsyncPropertySetEvent e = new _DBrowserEvents_AsyncPropertySetEvent(propertyName, namespaceName, propertyValue, successCallback, failCallback);
            this.parent.RaiseOnAsyncPropertySet(this.parent, e);
        }

        /// <summary>
        /// Follows the PropertyGet pattern for event callbacks: e.eventCallback is copied into the
        /// ref parameter after the handlers run.
        /// </summary>
        public virtual void EventGet(string eventName, string namespaceName, ref object eventCallback) {
            _DBrowserEvents_EventGetEvent e = new _DBrowserEvents_EventGetEvent(eventName, namespaceName);
            this.parent.RaiseOnEventGet(this.parent, e);
            eventCallback = e.eventCallback;
        }

        public virtual void EventSet(string eventName, string namespaceName, object eventCallback) {
            _DBrowserEvents_EventSetEvent e = new _DBrowserEvents_EventSetEvent(eventName, namespaceName, eventCallback);
            this.parent.RaiseOnEventSet(this.parent, e);
        }

        public virtual void JSContextCreated() {
            System.EventArgs e = new System.EventArgs();
            this.parent.RaiseOnJSContextCreated(this.parent, e);
        }

        public virtual void JSContextReleased() {
            System.EventArgs e = new System.EventArgs();
            this.parent.RaiseOnJSContextReleased(this.parent, e);
        }

        public virtual void AfterCreated() {
            System.EventArgs e = new System.EventArgs();
            this.parent.RaiseOnAfterCreated(this.parent, e);
        }
    }
}
namespace BelreVo.Interop.BrowserMp {
    using System;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;
    
    
    /// <summary>
    /// Numbering starts at 1, so default(AuthType), which is 0, matches no named member;
    /// SetAuthentication should get an explicit value.
    /// </summary>
    public enum AuthType {
        
        AUTH_OTP = 1,
        
        AUTH_BASIC = 2,
        
        AUTH_NONE = 3,
    }
    
    /// <summary>
    /// The kind of navigation reported to Browse handlers; members are numbered 0 through 8 with no
    /// gaps.
    /// </summary>
    public enum BrowseType {
        
        BT_BACK_FORWARD = 0,
        
        BT_FORM_RESUBMITTED = 1,
        
        BT_FORM_SUBMITTED = 2,
        
        BT_LINK_CLICKED = 3,
        
        BT_OTHER = 4,
        
        BT_RELOAD = 5,
        
        BT_FORCE_RELOAD = 6,
        
        BT_OAUTH_REDIRECT = 7,
        
        /// <summary>A navigation of the top window, which the chart editor (040) cancels.</summary>
        BrowseTypeTopNavigate = 8,
    }

    [ComSourceInterfacesAttribute("BelreVo.Interop.BrowserMp._DBrowserEvents\0")]
    [GuidAttribute("FBACFE63-CD2C-41D7-8F9C-857380F254EE")]
    [TypeLibTypeAttribute(TypeLibTypeFlags.FCanCreate | TypeLibTypeFlags.FControl)]
    [ClassInterfaceAttribute(ClassInterfaceType.None)]
    [ComImportAttribute()]
    public partial class BrowserMpClass : _DBrowser, BrowserMp, _DBrowserEvents_Event {

        /// <summary>
        /// The extern members of this ComImport class have no managed body: the runtime sends each
        /// call to the native object, and DispId fixes the dispatch id that late-bound callers use.
        /// </summary>
        [DispIdAttribute(1)]
        [MethodImplAttribute(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        public virtual extern void Copy();

        [DispIdAttribute(2)]
        [MethodImplAttribute(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        public virtual extern void Cut();

        [DispIdAttribute(3)]
        [MethodImplAttribute(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        public virtual extern void Delete();

        [DispIdAttribute(4)]
        [MethodImplAttribute(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        public virtual extern void Execute([MarshalAsAttribute(UnmanagedType.BStr)] string javaScript);

        [DispIdAttribute(5)]
        [MethodImplAttribute(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        public virtual extern void GoBack();

        [DispIdAttribute(6)]
        [MethodImplAttribute(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        public virtual extern void GoForward();

        /// <summary>
        /// postData and headers carry OptionalAttribute, so COM-style callers may leave them out;
        /// url has no such mark.
        /// </summary>
        [DispIdAttribute(7)]
        [MethodImplAttribute(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        public virtual extern void LoadUrl([MarshalAsAttribute(UnmanagedType.BStr)] string url, [OptionalAttribute()] [MarshalAsAttribute(UnmanagedType.BStr)] string postData, [OptionalAttribute()] [MarshalAsAttribute(UnmanagedType.BStr)] string headers);

        [DispIdAttribute(8)]
        [MethodImplAttribute(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        public virtual extern void Paste();

        [DispIdAttribute(9)]
        [MethodImplAttribute(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        public virtual extern void Print();

        [DispIdAttribute(10)]
        [MethodImplAttribute(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        public virtual extern void Redo();

        [DispIdAttribute(11)]
        [MethodImplAttribute(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        public virtual extern void RegisterFunction([MarshalAsAttribute(UnmanagedType.BStr)] string functionName, [MarshalAsAttribute(UnmanagedType.BStr)] string namespaceName);

        /// <summary>
        /// Its dispatch id 43 lies outside the run of ids around it; callers that dispatch by id
        /// use 43, and the order of declarations here does not change that.
        /// </summary>
        [DispIdAttribute(43)]
        [MethodImplAttribute(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        public virtual extern void RegisterPublicFunction([MarshalAsAttribute(UnmanagedType.BStr)] string functionName, [MarshalAsAttribute(UnmanagedType.BStr)] string namespaceName);

        [DispIdAttribute(12)]
        [MethodImplAttribute(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        public virtual extern void Reload();

        [DispIdAttribute(13)]
        [MethodImplAttribute(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        public virtual extern void ForceReload();

        [DispIdAttribute(14)]
        [MethodImplAttribute(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        public virtual extern void SelectAll();

        [DispIdAttribute(15)]
        [MethodImplAttribute(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        public virtual extern void StopLoad();

        [DispIdAttribute(16)]
        [MethodImplAttribute(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        public virtual extern void Undo();

        [DispIdAttribute(17)]
        [MethodImplAttribute(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        public virtual extern void ViewSource();

        [DispIdAttribute(19)]
        [MethodImplAttribute(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        public virtual extern void LoadSourceString([MarshalAsAttribute(UnmanagedType.BStr)] string sourceString, [MarshalAsAttribute(UnmanagedType.BStr)] string target);

        /// <summary>
        /// authArgs crosses as a SAFEARRAY of VARIANTs, so its elements may be of mixed types.
        /// </summary>
        [DispIdAttribute(20)]
        [MethodImplAttribute(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        public virtual extern void SetAuthentication(AuthType AuthType, [MarshalAsAttribute(UnmanagedType.SafeArray, SafeArraySubType=VarEnum.VT_VARIANT)] Array authArgs);

        [DispIdAttribute(23)]
        [MethodImplAttribute(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        public virtual extern void LaunchInspector();

        /// <summary>
        /// The access mode is one of the PropertyAccessType values; READ_ONLY and all of its
        /// aliases pass the same value, 1.
        /// </summary>
        [DispIdAttribute(24)]
        [MethodImplAttribute(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        public virtual extern void RegisterProperty([InAttribute()] [MarshalAsAttribute(UnmanagedType.BStr)] string propertyName, [InAttribute()] [MarshalAsAttribute(UnmanagedType.BStr)] string namespaceName, [InAttribute()] PropertyAccessType PropertyAccessType);

        [DispIdAttribute(25)]
        [MethodImplAttribute(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        public virtual extern void ForceGarbageCollection();

        [DispIdAttribute(27)]
        [MethodImplAttribute(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        public virtual extern void ShowFindDialog();

        /// <summary>
        /// FHidden keeps this member out of the list that type library browsers show; it can still
        /// be called like the others.
        /// </summary>
        [DispIdAttribute(28)]
        [TypeLibFuncAttribute(TypeLibFuncFlags.FHidden)]
        [MethodImplAttribute(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        public virtual extern void DisableDomainWhitelisting(bool disableWhitelisting);

        [DispIdAttribute(29)]
        [MethodImplAttribute(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        public virtual extern void DisableSecureWhitelisting(bool disableWhitelisting);

        [DispIdAttribute(30)]
        [MethodImplAttribute(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        public virtual extern void StartDownload([InAttribute()] [MarshalAsAttribute(UnmanagedType.BStr)] string url);

        [DispIdAttribute(31)]
        [MethodImplAttribute(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        public virtual extern void RegisterEvent([InAttribute()] [MarshalAsAttribute(UnmanagedType.BStr)] string eventName, [InAttribute()] [MarshalAsAttribute(UnmanagedType.BStr)] string namespaceName);

        [DispIdAttribute(44)]
        [MethodImplAttribute(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        public virtual extern void RegisterPublicEvent([InAttribute()] [MarshalAsAttribute(UnmanagedType.BStr)] string eventName, [InAttribute()] [MarshalAsAttribute(UnmanagedType.BStr)] string namespaceName);

        [DispIdAttribute(32)]
        [MethodImplAttribute(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        public virtual extern void OnScreenPositionChanging();

        [DispIdAttribute(33)]
        [MethodImplAttribute(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        public virtual extern void DisableJavascriptApi(bool DisableJavascriptApi);

        [DispIdAttribute(34)]
        [MethodImplAttribute(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        public virtual extern void SetFocus(bool SetFocus);

        /// <summary>
        /// filters travels as a SAFEARRAY of BSTRs, and the callback, marshalled as Struct, crosses
        /// as a VARIANT holding the object.
        /// </summary>
        [DispIdAttribute(35)]
        [MethodImplAttribute(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        public virtual extern void StartEventTracing([InAttribute()] [MarshalAsAttribute(UnmanagedType.SafeArray, SafeArraySubType=VarEnum.VT_BSTR)] Array filters, [InAttribute()] [MarshalAsAttribute(UnmanagedType.Struct)] object _callback);

        /// <summary>
        /// Marshals the callback the same way as StartEventTracing, with the output file name
        /// passed as a BSTR.
        /// </summary>
        [DispIdAttribute(36)]
        [MethodImplAttribute(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        public virtual extern void EndEventTracing([InAttribute()] [MarshalAsAttribute(UnmanagedType.BStr)] string filename, [InAttribute()] [MarshalAsAttribute(UnmanagedType.Struct)] object _callback);

        [DispIdAttribute(37)]
        [MethodImplAttribute(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        public virtual extern void SetWindowPosToZero();

        [DispIdAttribute(40)]
        [MethodImplAttribute(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        public virtual extern void SetSize([InAttribute()] int width, [InAttribute()] int height);
    }

    /// <summary>
    /// Creatable COM class exposing IBrowserInit; its CLSID must match the native registration.
    /// Written in managed code: the browser engine behind it is not rebuilt, so there is nothing to
    /// start and the browser counts as initialized once the class is made.
    /// </summary>
    [GuidAttribute("6889CE2B-FAF5-4DC6-888A-64762854081C")]
    [TypeLibTypeAttribute(TypeLibTypeFlags.FCanCreate)]
    [ClassInterfaceAttribute(ClassInterfaceType.None)]
    public class BrowserMpInitClass : IBrowserInit, BrowserMpInit {
        
        /// <summary>
        /// The body is empty, so a call through IBrowserInit on this class returns at once without
        /// touching any native object or throwing.
        /// </summary>
        public virtual void IsInitialized() {
        }
    }

    /// <summary>
    /// Unlike BrowserMpInitClass, this class is ComImport with an extern IsInitialized, so the call
    /// goes to the registered native class and its outcome depends on that object.
    /// </summary>
    [GuidAttribute("EC64667D-9769-4416-A236-EF0F7BF6E340")]
    [TypeLibTypeAttribute(TypeLibTypeFlags.FCanCreate)]
    [ClassInterfaceAttribute(ClassInterfaceType.None)]
    [ComImportAttribute()]
    public class BrowserMpLazyInitClass : IBrowserInit, BrowserMpLazyInit {
        
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        public virtual extern void IsInitialized();
    }

    /// <summary>
    /// IUnknown-based rather than dual, so it has no IDispatch side: callers reach IsInitialized
    /// only through its vtable slot, and late-bound scripting cannot call it.
    /// </summary>
    [InterfaceTypeAttribute(ComInterfaceType.InterfaceIsIUnknown)]
    [GuidAttribute("EC2E90EB-7E1F-4A25-A52C-BB9CD1913E41")]
    [ComImportAttribute()]
    public interface IBrowserInit {
        
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        void IsInitialized();
    }
    
    /// <summary>
    /// Passed into PrintOptions and copied back out of it, so a handler may switch between the two
    /// values.
    /// </summary>
    public enum PageOrientation {
        
        PORTRAIT = 0,
        
        LANDSCAPE = 1,
    }
    
    public enum PageType {
        
        LETTER = 0,
        
        LEGAL = 1,
        
        EXECUTIVE = 2,
        
        A3 = 3,
        
        A4 = 4,
        
        CUSTOM = 5,
    }
    
    /// <summary>
    /// The value given to RegisterProperty to set how script may access a registered property.
    /// </summary>
    public enum PropertyAccessType {
        
        READ_WRITE = 0,
        
        READ_ONLY = 1,
        
        /// <summary>
        /// Read and written, and set back to null after every refresh of the page.
        /// </summary>
        ClearAfterEveryRefresh = 2,

        /// <summary>
        /// The names 069's dispatchers and 014's dialog give the read-only access.
        /// </summary>
        Get = READ_ONLY,
        /// <summary>
        /// Several names share the value 1, and Enum.ToString or Enum.GetName may return any of
        /// them for it, so code should compare the values rather than the printed names.
        /// </summary>
        kReadOnly = READ_ONLY,
        PROPERTY_ACCESS_READ_ONLY = READ_ONLY,
        ereadonly = READ_ONLY,
    }
}
