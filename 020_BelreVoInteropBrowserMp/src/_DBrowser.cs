/*
 * Declares the COM interop surface of a browser control: calls go into the control through the
 * _DBrowser dispatch interface, and the control calls back through the _DBrowserEvents source
 * interface. Each source method has a matching delegate and an event on _DBrowserEvents_Event,
 * which the ComEventInterface attribute ties to _DBrowserEvents_EventProvider. The provider's
 * explicit event accessors pass each handler to its add_ or remove_ method. BrowserMp joins both
 * interfaces and, through its CoClass attribute, lets new BrowserMp() create a BrowserMpClass,
 * whose extern properties and events the runtime forwards to the COM object.
 */
namespace BelreVo.Interop.BrowserMp
{
    using System;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;

    /// <summary>
    /// Dispatch interface of the multi-process browser control: its methods, with the DispIds of
    /// BrowserMpClass, and the properties that AxBrowserMp reads and sets.
    /// </summary>
    [ComImport, Guid("352C309F-9DAD-47B8-83FF-C4DB538496FA"), TypeLibType(TypeLibTypeFlags.FDispatchable), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    public interface _DBrowser
    {
        /// <summary>
        /// Calls on an IDispatch interface go through IDispatch::Invoke with the number in DispId,
        /// so that number, not the member's name or its place in this list, binds it to the
        /// control. Giving a member another number would reach a different member or none.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(1)]
        void Copy();
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(2)]
        void Cut();
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(3)]
        void Delete();
        /// <summary>
        /// The script crosses as a BSTR and the method returns void, so nothing the script
        /// evaluates to comes back through this call.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(4)]
        void Execute([MarshalAs(UnmanagedType.BStr)] string javaScript);
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(5)]
        void GoBack();
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(6)]
        void GoForward();
        /// <summary>
        /// The Optional attribute lets callers leave out postData and headers; url is the only
        /// argument that must be given.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(7)]
        void LoadUrl([MarshalAs(UnmanagedType.BStr)] string url, [Optional, MarshalAs(UnmanagedType.BStr)] string postData, [Optional, MarshalAs(UnmanagedType.BStr)] string headers);
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(8)]
        void Paste();
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(9)]
        void Print();
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(10)]
        void Redo();
        /// <summary>
        /// Takes a function name and a namespace name, the same pair of strings that the
        /// FunctionCalled and PromiseFunctionCalled events carry.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(11)]
        void RegisterFunction([MarshalAs(UnmanagedType.BStr)] string functionName, [MarshalAs(UnmanagedType.BStr)] string namespaceName);
        /// <summary>
        /// 0x2b is 43 and RegisterPublicEvent's 0x2c is 44, the two highest numbers here. Across
        /// methods and properties, each id from 1 to 44 is used exactly once, so the next free one
        /// is 45.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x2b)]
        void RegisterPublicFunction([MarshalAs(UnmanagedType.BStr)] string functionName, [MarshalAs(UnmanagedType.BStr)] string namespaceName);
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(12)]
        void Reload();
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(13)]
        void ForceReload();
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(14)]
        void SelectAll();
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(15)]
        void StopLoad();
        /// <summary>
        /// Hex and decimal DispIds are mixed: 0x10 is 16 and 0x11 is 17, continuing the decimal run
        /// that ends with StopLoad at 15.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x10)]
        void Undo();
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x11)]
        void ViewSource();
        /// <summary>
        /// 0x13 is 19. The 18 between it and ViewSource belongs to the ZoomLevel property, because
        /// methods and properties share one id space.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x13)]
        void LoadSourceString([MarshalAs(UnmanagedType.BStr)] string sourceString, [MarshalAs(UnmanagedType.BStr)] string target);
        /// <summary>
        /// authArgs crosses as a SAFEARRAY of VARIANTs, so a managed object array can be passed and
        /// each element is converted to a VARIANT on its own.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(20)]
        void SetAuthentication(AuthType AuthType, [MarshalAs(UnmanagedType.SafeArray, SafeArraySubType=VarEnum.VT_VARIANT)] Array authArgs);
        /// <summary>
        /// 0x17 is 23, just after the CanGoBack (21) and CanGoForward (22) properties.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x17)]
        void LaunchInspector();
        /// <summary>
        /// The In attributes mark all three arguments as input only, so nothing comes back through
        /// them. The name and namespace pair matches the one the PropertyGet, PropertySet,
        /// AsyncPropertyGet and AsyncPropertySet events carry.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x18)]
        void RegisterProperty([MarshalAs(UnmanagedType.BStr), In] string propertyName, [MarshalAs(UnmanagedType.BStr), In] string namespaceName, [In] PropertyAccessType PropertyAccessType);
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x19)]
        void ForceGarbageCollection();
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x1b)]
        void ShowFindDialog();
        /// <summary>
        /// FHidden marks this member to be kept out of what type library browsers show; it binds
        /// and runs like the others. Its bool crosses as a VARIANT_BOOL because the call goes
        /// through IDispatch.
        /// </summary>
        [TypeLibFunc(TypeLibFuncFlags.FHidden), DispId(0x1c), MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        void DisableDomainWhitelisting(bool disableWhitelisting);
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x1d)]
        void DisableSecureWhitelisting(bool disableWhitelisting);
        /// <summary>
        /// 30 is decimal here, sitting between 0x1d (29) and RegisterEvent's 0x1f (31).
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(30)]
        void StartDownload([MarshalAs(UnmanagedType.BStr), In] string url);
        /// <summary>
        /// The same name and namespace pair reaches the EventGet and EventSet events.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x1f)]
        void RegisterEvent([MarshalAs(UnmanagedType.BStr), In] string eventName, [MarshalAs(UnmanagedType.BStr), In] string namespaceName);
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x2c)]
        void RegisterPublicEvent([MarshalAs(UnmanagedType.BStr), In] string eventName, [MarshalAs(UnmanagedType.BStr), In] string namespaceName);
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x20)]
        void OnScreenPositionChanging();
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x21)]
        void DisableJavascriptApi(bool DisableJavascriptApi);
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x22)]
        void SetFocus(bool SetFocus);
        /// <summary>
        /// filters crosses as a SAFEARRAY of BSTRs, so a string array fits. UnmanagedType.Struct on
        /// an object parameter makes it travel as a VARIANT, so _callback can hold any value a
        /// VARIANT can carry.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x23)]
        void StartEventTracing([MarshalAs(UnmanagedType.SafeArray, SafeArraySubType=VarEnum.VT_BSTR), In] Array filters, [MarshalAs(UnmanagedType.Struct), In] object _callback);
        /// <summary>
        /// Takes its callback in the same VARIANT form as StartEventTracing, together with a file
        /// name as a BSTR.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x24)]
        void EndEventTracing([MarshalAs(UnmanagedType.BStr), In] string filename, [MarshalAs(UnmanagedType.Struct), In] object _callback);
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x25)]
        void SetWindowPosToZero();
        /// <summary>
        /// 40 is decimal. SetWindowPosToZero's 0x25 is 37, and 38 and 39 belong to WindowWidth and
        /// WindowHeight. SetSize is the only member here that takes a width and a height.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(40)]
        void SetSize([In] int width, [In] int height);
        /// <summary>
        /// A property carries one DispId, which IDispatch uses for both the get and the set call.
        /// It equals the 18 on BrowserMpClass.ZoomLevel.
        /// </summary>
        [DispId(18)]
        double ZoomLevel { [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)] get; [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)] set; }
        /// <summary>
        /// Read-only: with no setter declared, assigning it does not compile. NavStateChanged
        /// reports the same flag as an event argument.
        /// </summary>
        [DispId(21)]
        bool CanGoBack { [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)] get; }
        [DispId(22)]
        bool CanGoForward { [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)] get; }
        /// <summary>
        /// Readable and writable; the same 26 appears on BrowserMpClass.EnableFindFeature.
        /// </summary>
        [DispId(26)]
        bool EnableFindFeature { [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)] get; [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)] set; }
        [DispId(41)]
        bool EnableFocusStealFeature { [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)] get; [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)] set; }
        [DispId(42)]
        bool EnableErrorPageLoadFeature { [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)] get; [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)] set; }
        /// <summary>
        /// Read-only, like WindowHeight at 39.
        /// </summary>
        [DispId(38)]
        int WindowWidth { [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)] get; }
        [DispId(39)]
        int WindowHeight { [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)] get; }
    }

    /// <summary>
    /// Source interface of the control. Results a handler gives back (cancel, result, values)
    /// cross by reference, as the sink helper and the multicaster take them.
    /// </summary>
    [ComImportAttribute()]
    [GuidAttribute("285F3C80-3343-4B8B-B656-142B2A4C80EE")]
    [InterfaceTypeAttribute(ComInterfaceType.InterfaceIsIDispatch)]
    [TypeLibTypeAttribute(((short)(4096)))]
    public interface _DBrowserEvents
    {
        
        /// <summary>
        /// The control calls these methods and the sink receives each one by its DispId. The
        /// numbers run from 1 to 32 with 10 and 17 not used, which gives 30 methods, each matched
        /// to one event on _DBrowserEvents_Event.
        /// </summary>
        [PreserveSigAttribute()]
        [DispIdAttribute(1)]
        void AddressChanged([MarshalAsAttribute(UnmanagedType.BStr)] string url);
        /// <summary>
        /// cancel is by reference here, but _DBrowserEvents_BrowseEventHandler declares it out. A
        /// handler therefore has to assign it and cannot read what the control passed in.
        /// </summary>
        [PreserveSigAttribute()]
        [DispIdAttribute(2)]
        void Browse(
                    [MarshalAsAttribute(UnmanagedType.BStr)] string url, 
                    [MarshalAsAttribute(UnmanagedType.BStr)] string postData, 
                    BrowseType type, ref
                    bool cancel);
        [PreserveSigAttribute()]
        [DispIdAttribute(3)]
        void ContextMenu(int x, int y);
        [PreserveSigAttribute()]
        [DispIdAttribute(4)]
        void FocusGained();
        /// <summary>
        /// arguments and result are VARIANTs. result and exception are by reference here and out on
        /// the delegate, so a handler assigns both on every call, even when one of them has nothing
        /// to report.
        /// </summary>
        [PreserveSigAttribute()]
        [DispIdAttribute(5)]
        void FunctionCalled(
                            [MarshalAsAttribute(UnmanagedType.BStr)] string functionName, 
                            [MarshalAsAttribute(UnmanagedType.BStr)] string namespaceName, 
                            [MarshalAsAttribute(UnmanagedType.Struct)] object arguments, 
                            [MarshalAsAttribute(UnmanagedType.Struct)] ref
                            object result, 
                            [MarshalAsAttribute(UnmanagedType.BStr)] ref
                            string exception);
        /// <summary>
        /// Unlike FunctionCalled, nothing comes back by reference. success and failure arrive as
        /// VARIANT objects next to the arguments, and they are the only other values the handler is
        /// given.
        /// </summary>
        [PreserveSigAttribute()]
        [DispIdAttribute(6)]
        void PromiseFunctionCalled(
                                   [MarshalAsAttribute(UnmanagedType.BStr)] string functionName, 
                                   [MarshalAsAttribute(UnmanagedType.BStr)] string namespaceName, 
                                   [MarshalAsAttribute(UnmanagedType.Struct)] object arguments, 
                                   [MarshalAsAttribute(UnmanagedType.Struct)] object success, 
                                   [MarshalAsAttribute(UnmanagedType.Struct)] object failure);
        [PreserveSigAttribute()]
        [DispIdAttribute(7)]
        void LoadEnded(int status);
        /// <summary>
        /// Carries both the url and an int error code, while LoadEnded carries only an int status.
        /// </summary>
        [PreserveSigAttribute()]
        [DispIdAttribute(8)]
        void LoadFailed([MarshalAsAttribute(UnmanagedType.BStr)] string url, int errorCode);
        [PreserveSigAttribute()]
        [DispIdAttribute(9)]
        void LoadStarted();
        [PreserveSigAttribute()]
        [DispIdAttribute(11)]
        void TitleChanged([MarshalAsAttribute(UnmanagedType.BStr)] string title);
        /// <summary>
        /// The whole context arrives as one VARIANT, unlike ContextMenu, which passes x and y as
        /// two ints.
        /// </summary>
        [PreserveSigAttribute()]
        [DispIdAttribute(12)]
        void ContextMenuEx([MarshalAsAttribute(UnmanagedType.Struct)] object context);
        [PreserveSigAttribute()]
        [DispIdAttribute(13)]
        void JavaScriptConsoleMessage(
                                      int level, 
                                      [MarshalAsAttribute(UnmanagedType.BStr)] string message, 
                                      [MarshalAsAttribute(UnmanagedType.BStr)] string sourceString, 
                                      int line);
        /// <summary>
        /// All ten values are In and Out by reference, and the delegate keeps them as ref. A
        /// handler sees what the control sent, and any value it leaves alone goes back unchanged.
        /// </summary>
        [PreserveSigAttribute()]
        [DispIdAttribute(14)]
        void PrintOptions(
                          [InAttribute()] [OutAttribute()] ref PageOrientation orientation, 
                          [InAttribute()] [OutAttribute()] ref PageType type, 
                          [InAttribute()] [OutAttribute()] ref double length, 
                          [InAttribute()] [OutAttribute()] ref double width, 
                          [InAttribute()] [OutAttribute()] ref double leftMargin, 
                          [InAttribute()] [OutAttribute()] ref double topMargin, 
                          [InAttribute()] [OutAttribute()] ref double rightMargin, 
                          [InAttribute()] [OutAttribute()] ref double bottomMargin, 
                          [InAttribute()] [OutAttribute()] ref double headerMargin, 
                          [InAttribute()] [OutAttribute()] ref double footerMargin);
        [PreserveSigAttribute()]
        [DispIdAttribute(15)]
        void Close();
        /// <summary>
        /// popupBrowser arrives as a raw IUnknown, an untyped object the handler has to cast before
        /// use. Each of x, y, width and height comes with a bool of its own, and additionalFeatures
        /// is a SAFEARRAY of BSTRs, which is a string array on the managed side.
        /// </summary>
        [PreserveSigAttribute()]
        [DispIdAttribute(16)]
        void PopupCreated(
                          [InAttribute()] [MarshalAsAttribute(UnmanagedType.IUnknown)] object popupBrowser, 
                          [InAttribute()] int x, 
                          [InAttribute()] bool xSet, 
                          [InAttribute()] int y, 
                          [InAttribute()] bool ySet, 
                          [InAttribute()] int width, 
                          [InAttribute()] bool widthSet, 
                          [InAttribute()] int height, 
                          [InAttribute()] bool heightSet, 
                          [InAttribute()] bool isPopup, 
                          [InAttribute()] [MarshalAsAttribute(UnmanagedType.SafeArray, SafeArraySubType=VarEnum.VT_BSTR)] Array additionalFeatures);
        /// <summary>
        /// DispId 18 follows Close's 16. serverFileSize is a 64-bit unsigned value, and cancel
        /// stays ref in the delegate as well, so a handler can read its incoming value.
        /// </summary>
        [PreserveSigAttribute()]
        [DispIdAttribute(18)]
        void DownloadStarted(
                             [InAttribute()] [MarshalAsAttribute(UnmanagedType.IUnknown)] object downloader, 
                             [InAttribute()] [MarshalAsAttribute(UnmanagedType.BStr)] string serverFilename, 
                             [InAttribute()] ulong serverFileSize, 
                             [InAttribute()] [OutAttribute()] ref bool cancel);
        [PreserveSigAttribute()]
        [DispIdAttribute(19)]
        void StatusChanged([MarshalAsAttribute(UnmanagedType.BStr)] string text);
        /// <summary>
        /// Reports in one call the same two flags that _DBrowser exposes as CanGoBack and
        /// CanGoForward, plus isLoading.
        /// </summary>
        [PreserveSigAttribute()]
        [DispIdAttribute(20)]
        void NavStateChanged([InAttribute()] bool CanGoBack, [InAttribute()] bool CanGoForward, [InAttribute()] bool isLoading);
        [PreserveSigAttribute()]
        [DispIdAttribute(21)]
        void FocusTaken([InAttribute()] bool reverse);
        /// <summary>
        /// As with Browse, cancel is ref here but out in the delegate, so a handler has to set it.
        /// </summary>
        [PreserveSigAttribute()]
        [DispIdAttribute(22)]
        void FocusSet([InAttribute()] bool isWidget, ref bool cancel);
        [PreserveSigAttribute()]
        [DispIdAttribute(23)]
        void ContentsSizeChanged([InAttribute()] int width, [InAttribute()] int height);
        /// <summary>
        /// propertyValue is a by-reference VARIANT here and out in the delegate, so a handler
        /// always supplies a value. PropertySet receives its value by value instead.
        /// </summary>
        [PreserveSigAttribute()]
        [DispIdAttribute(24)]
        void PropertyGet(
                         [InAttribute()] [MarshalAsAttribute(UnmanagedType.BStr)] string propertyName, 
                         [InAttribute()] [MarshalAsAttribute(UnmanagedType.BStr)] string namespaceName, 
                         [MarshalAsAttribute(UnmanagedType.Struct)] ref object propertyValue);
        [PreserveSigAttribute()]
        [DispIdAttribute(25)]
        void PropertySet(
                         [InAttribute()] [MarshalAsAttribute(UnmanagedType.BStr)] string propertyName, 
                         [InAttribute()] [MarshalAsAttribute(UnmanagedType.BStr)] string namespaceName, 
                         [InAttribute()] [MarshalAsAttribute(UnmanagedType.Struct)] object propertyValue);
        /// <summary>
        /// Nothing is returned by reference; any answer can only travel through successCallback or
        /// failCallback, both VARIANTs.
        /// </summary>
        [PreserveSigAttribute()]
        [DispIdAttribute(26)]
        void AsyncPropertyGet(
                              [InAttribute()] [MarshalAsAttribute(UnmanagedType.BStr)] string propertyName, 
                              [InAttribute()] [MarshalAsAttribute(UnmanagedType.BStr)] string namespaceName, 
                              [InAttribute()] [MarshalAsAttribute(UnmanagedType.Struct)] object successCallback, 
                              [InAttribute()] [MarshalAsAttribute(UnmanagedType.Struct)] object failCallback);
        /// <summary>
        /// Like AsyncPropertyGet but also takes the value; every parameter is input only.
        /// </summary>
        [PreserveSigAttribute()]
        [DispIdAttribute(27)]
        void AsyncPropertySet(
                              [InAttribute()] [MarshalAsAttribute(UnmanagedType.BStr)] string propertyName, 
                              [InAttribute()] [MarshalAsAttribute(UnmanagedType.BStr)] string namespaceName, 
                              [InAttribute()] [MarshalAsAttribute(UnmanagedType.Struct)] object propertyValue, 
                              [InAttribute()] [MarshalAsAttribute(UnmanagedType.Struct)] object successCallback, 
                              [InAttribute()] [MarshalAsAttribute(UnmanagedType.Struct)] object failCallback);
        /// <summary>
        /// eventCallback is by reference here and out in the delegate, while EventSet receives its
        /// callback by value.
        /// </summary>
        [PreserveSigAttribute()]
        [DispIdAttribute(28)]
        void EventGet(
                      [InAttribute()] [MarshalAsAttribute(UnmanagedType.BStr)] string eventName, 
                      [InAttribute()] [MarshalAsAttribute(UnmanagedType.BStr)] string namespaceName, 
                      [MarshalAsAttribute(UnmanagedType.Struct)] ref object eventCallback);
        [PreserveSigAttribute()]
        [DispIdAttribute(29)]
        void EventSet(
                      [InAttribute()] [MarshalAsAttribute(UnmanagedType.BStr)] string eventName, 
                      [InAttribute()] [MarshalAsAttribute(UnmanagedType.BStr)] string namespaceName, 
                      [InAttribute()] [MarshalAsAttribute(UnmanagedType.Struct)] object eventCallback);
        /// <summary>
        /// JSContextCreated, JSContextReleased and AfterCreated take no arguments, and each has a
        /// parameterless delegate.
        /// </summary>
        [PreserveSigAttribute()]
        [DispIdAttribute(30)]
        void JSContextCreated();
        [PreserveSigAttribute()]
        [DispIdAttribute(31)]
        void JSContextReleased();
        [PreserveSigAttribute()]
        [DispIdAttribute(32)]
        void AfterCreated();
    }

    /// <summary>
    /// Delegates matching each event signature, for the event provider and its sink helpers.
    /// </summary>
    [ComVisibleAttribute(false)]
    public delegate void _DBrowserEvents_AddressChangedEventHandler([MarshalAsAttribute(UnmanagedType.BStr)] string url);
    
    /// <summary>
    /// ComVisible(false) keeps these delegates out of what the assembly exposes to COM; they serve
    /// the managed events only. Their order does not affect binding, since events bind by DispId
    /// through the source interface.
    /// </summary>
    [ComVisibleAttribute(false)]
    public delegate void _DBrowserEvents_AfterCreatedEventHandler();
    
    /// <summary>
    /// Because cancel is out, a handler has to assign it. If several handlers run as one multicast
    /// delegate, each writes the same variable in turn, and the last one's value is what the call
    /// leaves.
    /// </summary>
    [ComVisibleAttribute(false)]
    public delegate void _DBrowserEvents_BrowseEventHandler(
        [MarshalAsAttribute(UnmanagedType.BStr)] string url, 
        [MarshalAsAttribute(UnmanagedType.BStr)] string postData, 
        BrowseType type, out
        bool cancel);
    
    [ComVisibleAttribute(false)]
    public delegate void _DBrowserEvents_CloseEventHandler();
    
    [ComVisibleAttribute(false)]
    public delegate void _DBrowserEvents_ContentsSizeChangedEventHandler(
        [InAttribute()] int width, 
        [InAttribute()] int height);
    
    [ComVisibleAttribute(false)]
    public delegate void _DBrowserEvents_ContextMenuEventHandler(int x, int y);
    
    [ComVisibleAttribute(false)]
    public delegate void _DBrowserEvents_ContextMenuExEventHandler(
        [MarshalAsAttribute(UnmanagedType.Struct)] object context);
    
    [ComVisibleAttribute(false)]
    public delegate void _DBrowserEvents_FocusGainedEventHandler();
    
    /// <summary>
    /// The same out rule as Browse: cancel must be assigned before the handler returns.
    /// </summary>
    [ComVisibleAttribute(false)]
    public delegate void _DBrowserEvents_FocusSetEventHandler(
        [InAttribute()] bool isWidget, out
        bool cancel);
    
    [ComVisibleAttribute(false)]
    public delegate void _DBrowserEvents_FocusTakenEventHandler([InAttribute()] bool reverse);
    
    /// <summary>
    /// Both result and exception are out, so every handler assigns the pair. A null object marshals
    /// as an empty VARIANT and a null string as a null BSTR.
    /// </summary>
    [ComVisibleAttribute(false)]
    public delegate void _DBrowserEvents_FunctionCalledEventHandler(
        [MarshalAsAttribute(UnmanagedType.BStr)] string functionName, 
        [MarshalAsAttribute(UnmanagedType.BStr)] string namespaceName, 
        [MarshalAsAttribute(UnmanagedType.Struct)] object arguments, 
        [MarshalAsAttribute(UnmanagedType.Struct)] out
        object result, 
        [MarshalAsAttribute(UnmanagedType.BStr)] out
        string exception);
    
    [ComVisibleAttribute(false)]
    public delegate void _DBrowserEvents_JSContextCreatedEventHandler();
    
    [ComVisibleAttribute(false)]
    public delegate void _DBrowserEvents_JSContextReleasedEventHandler();
    
    [ComVisibleAttribute(false)]
    public delegate void _DBrowserEvents_JavaScriptConsoleMessageEventHandler(
        int level, 
        [MarshalAsAttribute(UnmanagedType.BStr)] string message, 
        [MarshalAsAttribute(UnmanagedType.BStr)] string sourceString, 
        int line);
    
    [ComVisibleAttribute(false)]
    public delegate void _DBrowserEvents_LoadEndedEventHandler(int status);
    
    [ComVisibleAttribute(false)]
    public delegate void _DBrowserEvents_LoadFailedEventHandler(
        [MarshalAsAttribute(UnmanagedType.BStr)] string url, 
        int errorCode);
    
    [ComVisibleAttribute(false)]
    public delegate void _DBrowserEvents_LoadStartedEventHandler();
    
    [ComVisibleAttribute(false)]
    public delegate void _DBrowserEvents_NavStateChangedEventHandler(
        [InAttribute()] bool CanGoBack, 
        [InAttribute()] bool CanGoForward, 
        [InAttribute()] bool isLoading);
    
    /// <summary>
    /// Mirrors the interface method exactly, with every parameter input only and the additional
    /// features as a string array.
    /// </summary>
    [ComVisibleAttribute(false)]
    public delegate void _DBrowserEvents_PopupCreatedEventHandler(
        [InAttribute()] [MarshalAsAttribute(UnmanagedType.IUnknown)] object popupBrowser, 
        [InAttribute()] int x, 
        [InAttribute()] bool xSet, 
        [InAttribute()] int y, 
        [InAttribute()] bool ySet, 
        [InAttribute()] int width, 
        [InAttribute()] bool widthSet, 
        [InAttribute()] int height, 
        [InAttribute()] bool heightSet, 
        [InAttribute()] bool isPopup, 
        [InAttribute()] [MarshalAsAttribute(UnmanagedType.SafeArray, SafeArraySubType=VarEnum.VT_BSTR)] Array additionalFeatures);
    
    /// <summary>
    /// ref, not out, so a handler may skip any value, and the value the control sent stays in
    /// place.
    /// </summary>
    [ComVisibleAttribute(false)]
    public delegate void _DBrowserEvents_PrintOptionsEventHandler(
        [InAttribute()] [OutAttribute()] ref PageOrientation orientation, 
        [InAttribute()] [OutAttribute()] ref PageType type, 
        [InAttribute()] [OutAttribute()] ref double length, 
        [InAttribute()] [OutAttribute()] ref double width, 
        [InAttribute()] [OutAttribute()] ref double leftMargin, 
        [InAttribute()] [OutAttribute()] ref double topMargin, 
        [InAttribute()] [OutAttribute()] ref double rightMargin, 
        [InAttribute()] [OutAttribute()] ref double bottomMargin, 
        [InAttribute()] [OutAttribute()] ref double headerMargin, 
        [InAttribute()] [OutAttribute()] ref double footerMargin);
    
    /// <summary>
    /// No out parameters: the handler only receives the two VARIANT objects, success and failure,
    /// alongside the arguments.
    /// </summary>
    [ComVisibleAttribute(false)]
    public delegate void _DBrowserEvents_PromiseFunctionCalledEventHandler(
        [MarshalAsAttribute(UnmanagedType.BStr)] string functionName, 
        [MarshalAsAttribute(UnmanagedType.BStr)] string namespaceName, 
        [MarshalAsAttribute(UnmanagedType.Struct)] object arguments, 
        [MarshalAsAttribute(UnmanagedType.Struct)] object success, 
        [MarshalAsAttribute(UnmanagedType.Struct)] object failure);
    
    [ComVisibleAttribute(false)]
    public delegate void _DBrowserEvents_StatusChangedEventHandler([MarshalAsAttribute(UnmanagedType.BStr)] string text);
    
    [ComVisibleAttribute(false)]
    public delegate void _DBrowserEvents_TitleChangedEventHandler([MarshalAsAttribute(UnmanagedType.BStr)] string title);

    /// <summary>
    /// Keeps ref with In and Out, as on the interface, unlike the out used for cancel in Browse and
    /// FocusSet.
    /// </summary>
    [ComVisibleAttribute(false)]
    public delegate void _DBrowserEvents_DownloadStartedEventHandler(
        [InAttribute()] [MarshalAsAttribute(UnmanagedType.IUnknown)] object downloader, 
        [InAttribute()] [MarshalAsAttribute(UnmanagedType.BStr)] string serverFilename, 
        [InAttribute()] ulong serverFileSize, 
        [InAttribute()] [OutAttribute()] ref bool cancel);

    /// <summary>
    /// Every handler must assign propertyValue; assigning null yields an empty VARIANT.
    /// </summary>
    [ComVisibleAttribute(false)]
    public delegate void _DBrowserEvents_PropertyGetEventHandler(
        [InAttribute()] [MarshalAsAttribute(UnmanagedType.BStr)] string propertyName, 
        [InAttribute()] [MarshalAsAttribute(UnmanagedType.BStr)] string namespaceName, 
        [MarshalAsAttribute(UnmanagedType.Struct)] out object propertyValue);

    [ComVisibleAttribute(false)]
    public delegate void _DBrowserEvents_PropertySetEventHandler(
        [InAttribute()] [MarshalAsAttribute(UnmanagedType.BStr)] string propertyName, 
        [InAttribute()] [MarshalAsAttribute(UnmanagedType.BStr)] string namespaceName, 
        [InAttribute()] [MarshalAsAttribute(UnmanagedType.Struct)] object propertyValue);

    /// <summary>
    /// Only input parameters, so this delegate returns nothing to the control directly.
    /// </summary>
    [ComVisibleAttribute(false)]
    public delegate void _DBrowserEvents_AsyncPropertyGetEventHandler(
        [InAttribute()] [MarshalAsAttribute(UnmanagedType.BStr)] string propertyName, 
        [InAttribute()] [MarshalAsAttribute(UnmanagedType.BStr)] string namespaceName, 
        [InAttribute()] [MarshalAsAttribute(UnmanagedType.Struct)] object successCallback, 
        [InAttribute()] [MarshalAsAttribute(UnmanagedType.Struct)] object failCallback);

    [ComVisibleAttribute(false)]
    public delegate void _DBrowserEvents_AsyncPropertySetEventHandler(
        [InAttribute()] [MarshalAsAttribute(UnmanagedType.BStr)] string propertyName, 
        [InAttribute()] [MarshalAsAttribute(UnmanagedType.BStr)] string namespaceName, 
        [InAttribute()] [MarshalAsAttribute(UnmanagedType.Struct)] object propertyValue, 
        [InAttribute()] [MarshalAsAttribute(UnmanagedType.Struct)] object successCallback, 
        [InAttribute()] [MarshalAsAttribute(UnmanagedType.Struct)] object failCallback);

    /// <summary>
    /// Same shape as PropertyGet: eventCallback is out and has to be assigned.
    /// </summary>
    [ComVisibleAttribute(false)]
    public delegate void _DBrowserEvents_EventGetEventHandler(
        [InAttribute()] [MarshalAsAttribute(UnmanagedType.BStr)] string eventName, 
        [InAttribute()] [MarshalAsAttribute(UnmanagedType.BStr)] string namespaceName, 
        [MarshalAsAttribute(UnmanagedType.Struct)] out object eventCallback);

    [ComVisibleAttribute(false)]
    public delegate void _DBrowserEvents_EventSetEventHandler(
        [InAttribute()] [MarshalAsAttribute(UnmanagedType.BStr)] string eventName, 
        [InAttribute()] [MarshalAsAttribute(UnmanagedType.BStr)] string namespaceName, 
        [InAttribute()] [MarshalAsAttribute(UnmanagedType.Struct)] object eventCallback);

    /// <summary>
    /// Managed view of the _DBrowserEvents source interface: one event per method, connected
    /// through _DBrowserEvents_EventProvider.
    /// </summary>
    [ComEventInterface(typeof(_DBrowserEvents), typeof(_DBrowserEvents_EventProvider)), TypeLibType(TypeLibTypeFlags.FHidden), ComVisible(false)]
    public interface _DBrowserEvents_Event
    {
        /// <summary>
        /// One event per source method, 30 in all and in the interface's order, each typed with the
        /// flat-parameter delegate of the same name.
        /// </summary>
        event _DBrowserEvents_AddressChangedEventHandler AddressChanged;
        event _DBrowserEvents_BrowseEventHandler Browse;
        event _DBrowserEvents_ContextMenuEventHandler ContextMenu;
        event _DBrowserEvents_FocusGainedEventHandler FocusGained;
        /// <summary>
        /// Uses the delegate whose result and exception are out parameters.
        /// </summary>
        event _DBrowserEvents_FunctionCalledEventHandler FunctionCalled;
        event _DBrowserEvents_PromiseFunctionCalledEventHandler PromiseFunctionCalled;
        event _DBrowserEvents_LoadEndedEventHandler LoadEnded;
        event _DBrowserEvents_LoadFailedEventHandler LoadFailed;
        event _DBrowserEvents_LoadStartedEventHandler LoadStarted;
        event _DBrowserEvents_TitleChangedEventHandler TitleChanged;
        event _DBrowserEvents_ContextMenuExEventHandler ContextMenuEx;
        event _DBrowserEvents_JavaScriptConsoleMessageEventHandler JavaScriptConsoleMessage;
        event _DBrowserEvents_PrintOptionsEventHandler PrintOptions;
        event _DBrowserEvents_CloseEventHandler Close;
        event _DBrowserEvents_PopupCreatedEventHandler PopupCreated;
        event _DBrowserEvents_DownloadStartedEventHandler DownloadStarted;
        event _DBrowserEvents_StatusChangedEventHandler StatusChanged;
        event _DBrowserEvents_NavStateChangedEventHandler NavStateChanged;
        event _DBrowserEvents_FocusTakenEventHandler FocusTaken;
        event _DBrowserEvents_FocusSetEventHandler FocusSet;
        event _DBrowserEvents_ContentsSizeChangedEventHandler ContentsSizeChanged;
        /// <summary>
        /// PropertyGet returns a value to the control through its out parameter; PropertySet, below
        /// it, does not.
        /// </summary>
        event _DBrowserEvents_PropertyGetEventHandler PropertyGet;
        event _DBrowserEvents_PropertySetEventHandler PropertySet;
        event _DBrowserEvents_AsyncPropertyGetEventHandler AsyncPropertyGet;
        event _DBrowserEvents_AsyncPropertySetEventHandler AsyncPropertySet;
        event _DBrowserEvents_EventGetEventHandler EventGet;
        event _DBrowserEvents_EventSetEventHandler EventSet;
        event _DBrowserEvents_JSContextCreatedEventHandler JSContextCreated;
        event _DBrowserEvents_JSContextReleasedEventHandler JSContextReleased;
        /// <summary>
        /// The last of the 30 events; each one here has a matching extern event on BrowserMpClass
        /// and an accessor pair on the provider.
        /// </summary>
        event _DBrowserEvents_AfterCreatedEventHandler AfterCreated;
    }

    /// <summary>
    /// Coclass interface of BrowserMpClass: the browser control with its event source.
    /// </summary>
    [ComImport, Guid("352C309F-9DAD-47B8-83FF-C4DB538496FA"), CoClass(typeof(BrowserMpClass))]
    public interface BrowserMp : _DBrowser, _DBrowserEvents_Event
    {
    }

    /// <summary>
    /// Coclass interface of BrowserMpInitClass.
    /// </summary>
    [ComImport, Guid("EC2E90EB-7E1F-4A25-A52C-BB9CD1913E41"), CoClass(typeof(BrowserMpInitClass))]
    public interface BrowserMpInit : IBrowserInit
    {
    }

    /// <summary>
    /// Coclass interface of BrowserMpLazyInitClass.
    /// </summary>
    [ComImport, Guid("EC2E90EB-7E1F-4A25-A52C-BB9CD1913E41"), CoClass(typeof(BrowserMpLazyInitClass))]
    public interface BrowserMpLazyInit : IBrowserInit
    {
    }

    /// <summary>
    /// The properties of _DBrowser and the events of the source interface on the coclass,
    /// forwarded by the runtime like its methods.
    /// </summary>
    public partial class BrowserMpClass
    {
        /// <summary>
        /// These DispIds equal the ones _DBrowser gives the same properties: 18, 21, 22, 26, 41,
        /// 42, 38 and 39. A number changed on one side no longer matches the other.
        /// </summary>
        [DispId(18)]
        public virtual extern double ZoomLevel { [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)] get; [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)] set; }
        /// <summary>
        /// Read-only here as on _DBrowser; only a get accessor exists.
        /// </summary>
        [DispId(21)]
        public virtual extern bool CanGoBack { [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)] get; }
        [DispId(22)]
        public virtual extern bool CanGoForward { [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)] get; }
        [DispId(26)]
        public virtual extern bool EnableFindFeature { [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)] get; [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)] set; }
        [DispId(41)]
        public virtual extern bool EnableFocusStealFeature { [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)] get; [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)] set; }
        [DispId(42)]
        public virtual extern bool EnableErrorPageLoadFeature { [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)] get; [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)] set; }
        /// <summary>
        /// Read-only width, with the height at 39 beside it.
        /// </summary>
        [DispId(38)]
        public virtual extern int WindowWidth { [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)] get; }
        [DispId(39)]
        public virtual extern int WindowHeight { [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)] get; }
        /// <summary>
        /// These events use the flat-parameter delegates of this namespace, not the
        /// sender-and-arguments delegates of the same names in the Ax namespace.
        /// </summary>
        public virtual extern event _DBrowserEvents_AddressChangedEventHandler AddressChanged;
        /// <summary>
        /// Carries the out cancel of its delegate, so handlers attached here have to assign it.
        /// </summary>
        public virtual extern event _DBrowserEvents_BrowseEventHandler Browse;
        public virtual extern event _DBrowserEvents_ContextMenuEventHandler ContextMenu;
        public virtual extern event _DBrowserEvents_FocusGainedEventHandler FocusGained;
        public virtual extern event _DBrowserEvents_FunctionCalledEventHandler FunctionCalled;
        public virtual extern event _DBrowserEvents_PromiseFunctionCalledEventHandler PromiseFunctionCalled;
        public virtual extern event _DBrowserEvents_LoadEndedEventHandler LoadEnded;
        public virtual extern event _DBrowserEvents_LoadFailedEventHandler LoadFailed;
        public virtual extern event _DBrowserEvents_LoadStartedEventHandler LoadStarted;
        public virtual extern event _DBrowserEvents_TitleChangedEventHandler TitleChanged;
        public virtual extern event _DBrowserEvents_ContextMenuExEventHandler ContextMenuEx;
        public virtual extern event _DBrowserEvents_JavaScriptConsoleMessageEventHandler JavaScriptConsoleMessage;
        public virtual extern event _DBrowserEvents_PrintOptionsEventHandler PrintOptions;
        public virtual extern event _DBrowserEvents_CloseEventHandler Close;
        public virtual extern event _DBrowserEvents_PopupCreatedEventHandler PopupCreated;
        public virtual extern event _DBrowserEvents_DownloadStartedEventHandler DownloadStarted;
        public virtual extern event _DBrowserEvents_StatusChangedEventHandler StatusChanged;
        public virtual extern event _DBrowserEvents_NavStateChangedEventHandler NavStateChanged;
        public virtual extern event _DBrowserEvents_FocusTakenEventHandler FocusTaken;
        public virtual extern event _DBrowserEvents_FocusSetEventHandler FocusSet;
        public virtual extern event _DBrowserEvents_ContentsSizeChangedEventHandler ContentsSizeChanged;
        public virtual extern event _DBrowserEvents_PropertyGetEventHandler PropertyGet;
        public virtual extern event _DBrowserEvents_PropertySetEventHandler PropertySet;
        public virtual extern event _DBrowserEvents_AsyncPropertyGetEventHandler AsyncPropertyGet;
        public virtual extern event _DBrowserEvents_AsyncPropertySetEventHandler AsyncPropertySet;
        public virtual extern event _DBrowserEvents_EventGetEventHandler EventGet;
        public virtual extern event _DBrowserEvents_EventSetEventHandler EventSet;
        public virtual extern event _DBrowserEvents_JSContextCreatedEventHandler JSContextCreated;
        public virtual extern event _DBrowserEvents_JSContextReleasedEventHandler JSContextReleased;
        /// <summary>
        /// The last of the 30 extern events, the same set that _DBrowserEvents_Event declares.
        /// </summary>
        public virtual extern event _DBrowserEvents_AfterCreatedEventHandler AfterCreated;
    }

    /// <summary>
    /// The events of _DBrowserEvents_Event, each attached and detached through the provider's
    /// add_ and remove_ methods.
    /// </summary>
    internal sealed partial class _DBrowserEvents_EventProvider
    {
        /// <summary>
        /// Explicit implementations make these events reachable only through a
        /// _DBrowserEvents_Event reference. The class is internal and sealed, so code outside the
        /// assembly cannot name it.
        /// </summary>
        event _DBrowserEvents_AddressChangedEventHandler _DBrowserEvents_Event.AddressChanged
        {
            // Each accessor hands the delegate it receives to the method named add_ or remove_
            // plus the event name, with no step in between.
            add { add_AddressChanged(value); }
            remove { remove_AddressChanged(value); }
        }
        event _DBrowserEvents_BrowseEventHandler _DBrowserEvents_Event.Browse
        {
            add { add_Browse(value); }
            remove { remove_Browse(value); }
        }
        event _DBrowserEvents_ContextMenuEventHandler _DBrowserEvents_Event.ContextMenu
        {
            add { add_ContextMenu(value); }
            remove { remove_ContextMenu(value); }
        }
        event _DBrowserEvents_FocusGainedEventHandler _DBrowserEvents_Event.FocusGained
        {
            add { add_FocusGained(value); }
            remove { remove_FocusGained(value); }
        }
        /// <summary>
        /// The FunctionCalled handler passed on here is the delegate with out result and exception.
        /// </summary>
        event _DBrowserEvents_FunctionCalledEventHandler _DBrowserEvents_Event.FunctionCalled
        {
            add { add_FunctionCalled(value); }
            remove { remove_FunctionCalled(value); }
        }
        event _DBrowserEvents_PromiseFunctionCalledEventHandler _DBrowserEvents_Event.PromiseFunctionCalled
        {
            add { add_PromiseFunctionCalled(value); }
            remove { remove_PromiseFunctionCalled(value); }
        }
        event _DBrowserEvents_LoadEndedEventHandler _DBrowserEvents_Event.LoadEnded
        {
            add { add_LoadEnded(value); }
            remove { remove_LoadEnded(value); }
        }
        event _DBrowserEvents_LoadFailedEventHandler _DBrowserEvents_Event.LoadFailed
        {
            add { add_LoadFailed(value); }
            remove { remove_LoadFailed(value); }
        }
        event _DBrowserEvents_LoadStartedEventHandler _DBrowserEvents_Event.LoadStarted
        {
            add { add_LoadStarted(value); }
            remove { remove_LoadStarted(value); }
        }
        event _DBrowserEvents_TitleChangedEventHandler _DBrowserEvents_Event.TitleChanged
        {
            add { add_TitleChanged(value); }
            remove { remove_TitleChanged(value); }
        }
        event _DBrowserEvents_ContextMenuExEventHandler _DBrowserEvents_Event.ContextMenuEx
        {
            add { add_ContextMenuEx(value); }
            remove { remove_ContextMenuEx(value); }
        }
        event _DBrowserEvents_JavaScriptConsoleMessageEventHandler _DBrowserEvents_Event.JavaScriptConsoleMessage
        {
            add { add_JavaScriptConsoleMessage(value); }
            remove { remove_JavaScriptConsoleMessage(value); }
        }
        /// <summary>
        /// PrintOptions handlers, passed on here, keep all ten values as ref.
        /// </summary>
        event _DBrowserEvents_PrintOptionsEventHandler _DBrowserEvents_Event.PrintOptions
        {
            add { add_PrintOptions(value); }
            remove { remove_PrintOptions(value); }
        }
        event _DBrowserEvents_CloseEventHandler _DBrowserEvents_Event.Close
        {
            add { add_Close(value); }
            remove { remove_Close(value); }
        }
        event _DBrowserEvents_PopupCreatedEventHandler _DBrowserEvents_Event.PopupCreated
        {
            add { add_PopupCreated(value); }
            remove { remove_PopupCreated(value); }
        }
        event _DBrowserEvents_DownloadStartedEventHandler _DBrowserEvents_Event.DownloadStarted
        {
            add { add_DownloadStarted(value); }
            remove { remove_DownloadStarted(value); }
        }
        event _DBrowserEvents_StatusChangedEventHandler _DBrowserEvents_Event.StatusChanged
        {
            add { add_StatusChanged(value); }
            remove { remove_StatusChanged(value); }
        }
        event _DBrowserEvents_NavStateChangedEventHandler _DBrowserEvents_Event.NavStateChanged
        {
            add { add_NavStateChanged(value); }
            remove { remove_NavStateChanged(value); }
        }
        event _DBrowserEvents_FocusTakenEventHandler _DBrowserEvents_Event.FocusTaken
        {
            add { add_FocusTaken(value); }
            remove { remove_FocusTaken(value); }
        }
        event _DBrowserEvents_FocusSetEventHandler _DBrowserEvents_Event.FocusSet
        {
            add { add_FocusSet(value); }
            remove { remove_FocusSet(value); }
        }
        event _DBrowserEvents_ContentsSizeChangedEventHandler _DBrowserEvents_Event.ContentsSizeChanged
        {
            add { add_ContentsSizeChanged(value); }
            remove { remove_ContentsSizeChanged(value); }
        }
        /// <summary>
        /// PropertyGet handlers, passed on here, carry the out propertyValue.
        /// </summary>
        event _DBrowserEvents_PropertyGetEventHandler _DBrowserEvents_Event.PropertyGet
        {
            add { add_PropertyGet(value); }
            remove { remove_PropertyGet(value); }
        }
        event _DBrowserEvents_PropertySetEventHandler _DBrowserEvents_Event.PropertySet
        {
            add { add_PropertySet(value); }
            remove { remove_PropertySet(value); }
        }
        event _DBrowserEvents_AsyncPropertyGetEventHandler _DBrowserEvents_Event.AsyncPropertyGet
        {
            add { add_AsyncPropertyGet(value); }
            remove { remove_AsyncPropertyGet(value); }
        }
        event _DBrowserEvents_AsyncPropertySetEventHandler _DBrowserEvents_Event.AsyncPropertySet
        {
            add { add_AsyncPropertySet(value); }
            remove { remove_AsyncPropertySet(value); }
        }
        event _DBrowserEvents_EventGetEventHandler _DBrowserEvents_Event.EventGet
        {
            add { add_EventGet(value); }
            remove { remove_EventGet(value); }
        }
        event _DBrowserEvents_EventSetEventHandler _DBrowserEvents_Event.EventSet
        {
            add { add_EventSet(value); }
            remove { remove_EventSet(value); }
        }
        event _DBrowserEvents_JSContextCreatedEventHandler _DBrowserEvents_Event.JSContextCreated
        {
            add { add_JSContextCreated(value); }
            remove { remove_JSContextCreated(value); }
        }
        event _DBrowserEvents_JSContextReleasedEventHandler _DBrowserEvents_Event.JSContextReleased
        {
            add { add_JSContextReleased(value); }
            remove { remove_JSContextReleased(value); }
        }
        /// <summary>
        /// The last of the 30 accessor pairs. An explicit interface event must define both add and
        /// remove, so a new event on _DBrowserEvents_Event needs a full pair here.
        /// </summary>
        event _DBrowserEvents_AfterCreatedEventHandler _DBrowserEvents_Event.AfterCreated
        {
            add { add_AfterCreated(value); }
            remove { remove_AfterCreated(value); }
        }
    }
}
