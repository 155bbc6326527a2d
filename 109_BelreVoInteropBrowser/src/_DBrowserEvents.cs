/*
 * Declares managed views of two COM dispatch interfaces and a set of delegate types for the events
 * of the first. A COM component invokes _DBrowserEvents through IDispatch, and each call selects a
 * member by its DispId rather than by name or position. The runtime marshals BSTR arguments to
 * string, VARIANT arguments to object and SAFEARRAY arguments to Array. Parameters passed by ref
 * send values back to the caller, such as cancel flags, function results and print settings. The
 * delegates mirror the interface methods, and _IDownloaderEvents is a separate sink declared the
 * same way.
 */
namespace BelreVo.Interop.Browser
{
    using System;
    using System.Runtime.InteropServices;
    
    
    /// <summary>
    /// ComImport with this Guid binds the interface to an existing COM interface id, so the Guid
    /// must match the component's type library or events never reach it. InterfaceIsIDispatch means
    /// calls arrive only through IDispatch.Invoke, and 4096 is TypeLibTypeFlags.FDispatchable.
    /// DispIds run from 1 to 32 but skip 10 and 17, so renumbering or filling those gaps would send
    /// calls to the wrong member.
    /// </summary>
    [ComImportAttribute()]
    [GuidAttribute("285F3C80-3343-4B8B-B656-142B2A4C80EE")]
    [InterfaceTypeAttribute(ComInterfaceType.InterfaceIsIDispatch)]
    [TypeLibTypeAttribute(((short)(4096)))]
    public interface _DBrowserEvents
    {
        
        // AddressChanged
        [PreserveSigAttribute()]
        [DispIdAttribute(1)]
        void AddressChanged([MarshalAsAttribute(UnmanagedType.BStr)] string url);
        /// <summary>
        /// The caller reads cancel back after the call returns, so setting it to true inside an
        /// implementation reports a cancel request to the caller. The url and postData strings
        /// arrive as BSTRs and may be null if the caller passes a null BSTR.
        /// </summary>
        [PreserveSigAttribute()]
        [DispIdAttribute(2)]
        void Browse(
                    [MarshalAsAttribute(UnmanagedType.BStr)] string url, 
                    [MarshalAsAttribute(UnmanagedType.BStr)] string postData, 
                    BrowseType type, ref
                    bool cancel);
        /// <summary>
        /// The x and y values are passed as plain ints with no marshaling attribute, so they arrive
        /// as 32-bit integers exactly as the caller supplied them.
        /// </summary>
        [PreserveSigAttribute()]
        [DispIdAttribute(3)]
        void ContextMenu(int x, int y);
        [PreserveSigAttribute()]
        [DispIdAttribute(4)]
        void FocusGained();
        /// <summary>
        /// The arguments parameter is a VARIANT, so it may hold a single value or a wrapped array
        /// depending on what the caller puts in it. The result and exception values are both by
        /// ref, so an implementation reports its outcome by assigning one or both of them before
        /// returning.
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
        /// Unlike FunctionCalled, nothing is returned through parameters here. The success and
        /// failure VARIANTs are passed in so the outcome can be delivered later instead of during
        /// this call.
        /// </summary>
        [PreserveSigAttribute()]
        [DispIdAttribute(6)]
        void PromiseFunctionCalled(
                                   [MarshalAsAttribute(UnmanagedType.BStr)] string functionName, 
                                   [MarshalAsAttribute(UnmanagedType.BStr)] string namespaceName, 
                                   [MarshalAsAttribute(UnmanagedType.Struct)] object arguments, 
                                   [MarshalAsAttribute(UnmanagedType.Struct)] object success, 
                                   [MarshalAsAttribute(UnmanagedType.Struct)] object failure);
        /// <summary>
        /// The status value is passed through as a raw int, and this interface attaches no meaning
        /// to particular values.
        /// </summary>
        [PreserveSigAttribute()]
        [DispIdAttribute(7)]
        void LoadEnded(int status);
        [PreserveSigAttribute()]
        [DispIdAttribute(8)]
        void LoadFailed([MarshalAsAttribute(UnmanagedType.BStr)] string url, int errorCode);
        [PreserveSigAttribute()]
        [DispIdAttribute(9)]
        void LoadStarted();
        /// <summary>
        /// DispId 10 is unused between LoadStarted and TitleChanged, so this member must stay at 11
        /// to match the caller's dispatch table.
        /// </summary>
        [PreserveSigAttribute()]
        [DispIdAttribute(11)]
        void TitleChanged([MarshalAsAttribute(UnmanagedType.BStr)] string title);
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
        /// Every parameter is [In, Out] by ref, so an implementation sees the caller's current
        /// settings and may overwrite any of them. Values it leaves unchanged go back to the caller
        /// as they came in. The eight doubles have no stated unit, so keep them in whatever unit
        /// the caller uses.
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
        /// Each size or position int is followed by its own bool flag: x with xSet, y with ySet,
        /// width with widthSet and height with heightSet. Dispatch arguments bind by position, so
        /// this order must be kept. The additionalFeatures SAFEARRAY of BSTR arrives as a
        /// System.Array whose elements are strings.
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
        /// DispId 17 is skipped before this member. The downloader is marshaled as IUnknown and
        /// arrives as an untyped object. The serverFileSize value is an unsigned 64-bit count, and
        /// the cancel flag is [In, Out], so the caller both supplies its starting value and reads
        /// it back.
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
        [PreserveSigAttribute()]
        [DispIdAttribute(20)]
        void NavStateChanged([InAttribute()] bool CanGoBack, [InAttribute()] bool CanGoForward, [InAttribute()] bool isLoading);
        [PreserveSigAttribute()]
        [DispIdAttribute(21)]
        void FocusTaken([InAttribute()] bool reverse);
        /// <summary>
        /// The cancel flag is by ref, so an implementation can read the incoming value and also
        /// assign a new one for the caller to read.
        /// </summary>
        [PreserveSigAttribute()]
        [DispIdAttribute(22)]
        void FocusSet([InAttribute()] bool isWidget, ref bool cancel);
        [PreserveSigAttribute()]
        [DispIdAttribute(23)]
        void ContentsSizeChanged([InAttribute()] int width, [InAttribute()] int height);
        /// <summary>
        /// A synchronous getter: the value is returned by assigning the by-ref VARIANT
        /// propertyValue before the method returns.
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
        /// These asynchronous variants return nothing. They receive success and failure callbacks
        /// as VARIANTs, so the value or error can be delivered after the call has already returned.
        /// </summary>
        [PreserveSigAttribute()]
        [DispIdAttribute(26)]
        void AsyncPropertyGet(
                              [InAttribute()] [MarshalAsAttribute(UnmanagedType.BStr)] string propertyName, 
                              [InAttribute()] [MarshalAsAttribute(UnmanagedType.BStr)] string namespaceName, 
                              [InAttribute()] [MarshalAsAttribute(UnmanagedType.Struct)] object successCallback, 
                              [InAttribute()] [MarshalAsAttribute(UnmanagedType.Struct)] object failCallback);
        [PreserveSigAttribute()]
        [DispIdAttribute(27)]
        void AsyncPropertySet(
                              [InAttribute()] [MarshalAsAttribute(UnmanagedType.BStr)] string propertyName, 
                              [InAttribute()] [MarshalAsAttribute(UnmanagedType.BStr)] string namespaceName, 
                              [InAttribute()] [MarshalAsAttribute(UnmanagedType.Struct)] object propertyValue, 
                              [InAttribute()] [MarshalAsAttribute(UnmanagedType.Struct)] object successCallback, 
                              [InAttribute()] [MarshalAsAttribute(UnmanagedType.Struct)] object failCallback);
        /// <summary>
        /// Each event callback is passed as a VARIANT, so it arrives as an object with no interface
        /// type, and EventGet returns it through the by-ref parameter.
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
        [PreserveSigAttribute()]
        [DispIdAttribute(30)]
        void JSContextCreated();
        [PreserveSigAttribute()]
        [DispIdAttribute(31)]
        void JSContextReleased();
        /// <summary>
        /// DispId 32 is the highest id in this interface.
        /// </summary>
        [PreserveSigAttribute()]
        [DispIdAttribute(32)]
        void AfterCreated();
    }
    
    /// <summary>
    /// The delegates are marked ComVisible(false), which keeps them out of any type library
    /// exported from this assembly. Each one copies the parameter list of the interface method it
    /// is named after.
    /// </summary>
    [ComVisibleAttribute(false)]
    public delegate void _DBrowserEvents_AddressChangedEventHandler([MarshalAsAttribute(UnmanagedType.BStr)] string url);
    
    [ComVisibleAttribute(false)]
    public delegate void _DBrowserEvents_AfterCreatedEventHandler();
    
    /// <summary>
    /// This delegate uses out for cancel where the interface method uses ref. A handler therefore
    /// cannot read the incoming value and must assign cancel on every path before it returns.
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
    /// As with Browse, cancel is out here, so every handler must assign it even when it does not
    /// want to cancel.
    /// </summary>
    [ComVisibleAttribute(false)]
    public delegate void _DBrowserEvents_FocusSetEventHandler(
        [InAttribute()] bool isWidget, out
        bool cancel);
    
    [ComVisibleAttribute(false)]
    public delegate void _DBrowserEvents_FocusTakenEventHandler([InAttribute()] bool reverse);
    
    /// <summary>
    /// Both result and exception are out, so a handler must assign each of them before returning,
    /// for example null for exception when the call succeeded.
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
    /// The parameters repeat the interface's value and flag pairs in the same order, so a handler
    /// reading width must check widthSet in the same way.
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
    /// This delegate keeps ref rather than switching to out, so handlers receive the caller's
    /// current values and may change only those they need.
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
    /// No parameter is by ref, so this handler cannot return a value directly. Results must go
    /// through the success or failure objects.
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
    /// A second dispatch interface, declared like _DBrowserEvents but without PreserveSig on its
    /// members, and with DispIds 1 to 4 and no gaps.
    /// </summary>
    [InterfaceTypeAttribute(ComInterfaceType.InterfaceIsIDispatch)]
    [GuidAttribute("B5425BC7-FA54-4D88-A14C-FD0894A85325")]
    [TypeLibTypeAttribute(((short)(4096)))]
    [ComImportAttribute()]
    public interface _IDownloaderEvents
    {

        /// <summary>
        /// The bytesDownloaded value is an unsigned 64-bit count, so it cannot be negative and is
        /// not limited to the int range.
        /// </summary>
        [DispIdAttribute(1)]
        void ReceivedData([InAttribute()] ulong bytesDownloaded);

        /// <summary>
        /// DownloadStatus is marshaled by its underlying enum value, so its numeric values must
        /// match those used by the caller.
        /// </summary>
        [DispIdAttribute(2)]
        void DownloadCompleted([InAttribute()] DownloadStatus status);

        [DispIdAttribute(3)]
        void DownloadCanceled();

        /// <summary>
        /// The filename arrives as a BSTR together with a bool flag. Both are in-only, so nothing
        /// is sent back to the caller through these parameters.
        /// </summary>
        [DispIdAttribute(4)]
        void SetFilename(
            [InAttribute()] [MarshalAsAttribute(UnmanagedType.BStr)] string filename, 
            [InAttribute()] bool shouldUseFilePicker);
    }
}
