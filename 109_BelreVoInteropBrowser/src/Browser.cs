/*
 * Declares the COM interop surface of the browser control for managed callers. The coclass
 * interfaces Browser, BrowserInit, BrowserLazyInit and returnValueCallback let new on an interface
 * create the class named in its CoClass attribute. Browser adds _DBrowserEvents_Event, whose
 * ComEventInterface attribute ties the source interface to _DBrowserEvents_EventProvider; the
 * provider turns each attach and detach into a call of its add_ or remove_ method. The delegates
 * spelled out here are the event signatures that pass data back through ref or out parameters or
 * carry callback objects. BrowserClass repeats every event as virtual extern, with no accessor
 * bodies in C#.
 */
namespace BelreVo.Interop.Browser
{
    using System;
    using System.Runtime.InteropServices;

    /// <summary>
    /// Coclass interface of BrowserClass: the browser control with its event source.
    /// </summary>
    [ComImport, Guid("352C309F-9DAD-47B8-83FF-C4DB538496FA"), CoClass(typeof(BrowserClass))]
    public interface Browser : _DBrowser, _DBrowserEvents_Event
    {
    }

    /// <summary>
    /// Coclass interface of BrowserInitClass.
    /// </summary>
    [ComImport, Guid("EC2E90EB-7E1F-4A25-A52C-BB9CD1913E41"), CoClass(typeof(BrowserInitClass))]
    public interface BrowserInit : IBrowserInit
    {
    }

    /// <summary>
    /// Coclass interface of BrowserLazyInitClass.
    /// </summary>
    [ComImport, Guid("EC2E90EB-7E1F-4A25-A52C-BB9CD1913E41"), CoClass(typeof(BrowserLazyInitClass))]
    public interface BrowserLazyInit : IBrowserInit
    {
    }

    /// <summary>
    /// Receives the outcome of IJavaScriptFunction.AsyncExecuteWithReturnValue: the script's
    /// result, or its error text.
    /// </summary>
    [ComImport, Guid("F6E73F07-4736-4458-B8D8-64BC75D5E764"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    public interface IReturnValueCallback
    {
        /// <summary>
        /// InterfaceIsIUnknown makes this a vtable-only interface, so declaration order is slot
        /// order and OnSuccess must stay before OnError. The script's result arrives as a VARIANT
        /// and is unpacked into the object argument.
        /// </summary>
        void OnSuccess([In, MarshalAs(UnmanagedType.Struct)] object argument);
        /// <summary>
        /// The error text arrives as a BSTR and is converted to a managed string.
        /// </summary>
        void OnError([In, MarshalAs(UnmanagedType.BStr)] string error);
    }

    /// <summary>
    /// Coclass interface of returnValueCallbackClass.
    /// </summary>
    [ComImport, Guid("F6E73F07-4736-4458-B8D8-64BC75D5E764"), CoClass(typeof(returnValueCallbackClass))]
    public interface returnValueCallback : IReturnValueCallback
    {
    }

    /// <summary>
    /// Managed view of the _DBrowserEvents source interface: one event per method, connected
    /// through _DBrowserEvents_EventProvider.
    /// </summary>
    [ComEventInterface(typeof(_DBrowserEvents), typeof(_DBrowserEvents_EventProvider)), TypeLibType(TypeLibTypeFlags.FHidden), ComVisible(false)]
    public interface _DBrowserEvents_Event
    {
        /// <summary>
        /// Each event here needs a matching explicit accessor pair in _DBrowserEvents_EventProvider
        /// for that class to compile as the interface's implementer, and a matching extern event on
        /// BrowserClass to keep both surfaces alike.
        /// </summary>
        event _DBrowserEvents_AddressChangedEventHandler AddressChanged;
        event _DBrowserEvents_BrowseEventHandler Browse;
        event _DBrowserEvents_ContextMenuEventHandler ContextMenu;
        event _DBrowserEvents_FocusGainedEventHandler FocusGained;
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
        event _DBrowserEvents_PropertyGetEventHandler PropertyGet;
        event _DBrowserEvents_PropertySetEventHandler PropertySet;
        event _DBrowserEvents_AsyncPropertyGetEventHandler AsyncPropertyGet;
        event _DBrowserEvents_AsyncPropertySetEventHandler AsyncPropertySet;
        event _DBrowserEvents_EventGetEventHandler EventGet;
        event _DBrowserEvents_EventSetEventHandler EventSet;
        event _DBrowserEvents_JSContextCreatedEventHandler JSContextCreated;
        event _DBrowserEvents_JSContextReleasedEventHandler JSContextReleased;
        event _DBrowserEvents_AfterCreatedEventHandler AfterCreated;
    }

    /// <summary>
    /// downloader arrives as a raw IUnknown pointer wrapped in an object. serverFileSize is a
    /// 64-bit unsigned count, so sizes beyond 4 GB fit. With In and Out, the value a handler leaves
    /// in cancel is marshalled back to the event source.
    /// </summary>
    [ComVisibleAttribute(false)]
    public delegate void _DBrowserEvents_DownloadStartedEventHandler(
        [InAttribute()] [MarshalAsAttribute(UnmanagedType.IUnknown)] object downloader, 
        [InAttribute()] [MarshalAsAttribute(UnmanagedType.BStr)] string serverFilename, 
        [InAttribute()] ulong serverFileSize, 
        [InAttribute()] [OutAttribute()] ref bool cancel);

    /// <summary>
    /// propertyValue is out only and marshalled back as a VARIANT; C# requires every handler to
    /// assign it before returning.
    /// </summary>
    [ComVisibleAttribute(false)]
    public delegate void _DBrowserEvents_PropertyGetEventHandler(
        [InAttribute()] [MarshalAsAttribute(UnmanagedType.BStr)] string propertyName, 
        [InAttribute()] [MarshalAsAttribute(UnmanagedType.BStr)] string namespaceName, 
        [MarshalAsAttribute(UnmanagedType.Struct)] out object propertyValue);

    /// <summary>
    /// Setter counterpart of PropertyGet: the value comes in as a VARIANT, and nothing flows back.
    /// </summary>
    [ComVisibleAttribute(false)]
    public delegate void _DBrowserEvents_PropertySetEventHandler(
        [InAttribute()] [MarshalAsAttribute(UnmanagedType.BStr)] string propertyName, 
        [InAttribute()] [MarshalAsAttribute(UnmanagedType.BStr)] string namespaceName, 
        [InAttribute()] [MarshalAsAttribute(UnmanagedType.Struct)] object propertyValue);

    /// <summary>
    /// The two callbacks arrive as VARIANTs, so their concrete types are known only at run time;
    /// the handler returns nothing and has no out parameter.
    /// </summary>
    [ComVisibleAttribute(false)]
    public delegate void _DBrowserEvents_AsyncPropertyGetEventHandler(
        [InAttribute()] [MarshalAsAttribute(UnmanagedType.BStr)] string propertyName, 
        [InAttribute()] [MarshalAsAttribute(UnmanagedType.BStr)] string namespaceName, 
        [InAttribute()] [MarshalAsAttribute(UnmanagedType.Struct)] object successCallback, 
        [InAttribute()] [MarshalAsAttribute(UnmanagedType.Struct)] object failCallback);

    /// <summary>
    /// Like AsyncPropertyGet with the new value ahead of the two callbacks; the parameter order
    /// must match the event source's method.
    /// </summary>
    [ComVisibleAttribute(false)]
    public delegate void _DBrowserEvents_AsyncPropertySetEventHandler(
        [InAttribute()] [MarshalAsAttribute(UnmanagedType.BStr)] string propertyName, 
        [InAttribute()] [MarshalAsAttribute(UnmanagedType.BStr)] string namespaceName, 
        [InAttribute()] [MarshalAsAttribute(UnmanagedType.Struct)] object propertyValue, 
        [InAttribute()] [MarshalAsAttribute(UnmanagedType.Struct)] object successCallback, 
        [InAttribute()] [MarshalAsAttribute(UnmanagedType.Struct)] object failCallback);

    /// <summary>
    /// Same shape as PropertyGet, but for an event name: eventCallback is out only and is returned
    /// as a VARIANT.
    /// </summary>
    [ComVisibleAttribute(false)]
    public delegate void _DBrowserEvents_EventGetEventHandler(
        [InAttribute()] [MarshalAsAttribute(UnmanagedType.BStr)] string eventName, 
        [InAttribute()] [MarshalAsAttribute(UnmanagedType.BStr)] string namespaceName, 
        [MarshalAsAttribute(UnmanagedType.Struct)] out object eventCallback);

    /// <summary>
    /// Counterpart of EventGet: the callback for the named event comes in as a VARIANT, and nothing
    /// flows back.
    /// </summary>
    [ComVisibleAttribute(false)]
    public delegate void _DBrowserEvents_EventSetEventHandler(
        [InAttribute()] [MarshalAsAttribute(UnmanagedType.BStr)] string eventName, 
        [InAttribute()] [MarshalAsAttribute(UnmanagedType.BStr)] string namespaceName, 
        [InAttribute()] [MarshalAsAttribute(UnmanagedType.Struct)] object eventCallback);

    /// <summary>
    /// The events of the source interface on the coclass, forwarded by the runtime like its
    /// methods.
    /// </summary>
    public partial class BrowserClass
    {
        /// <summary>
        /// The events keep the names and delegate types of _DBrowserEvents_Event, so a handler
        /// written for one surface fits the other unchanged.
        /// </summary>
        public virtual extern event _DBrowserEvents_AddressChangedEventHandler AddressChanged;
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
        /// <summary>
        /// Shares _DBrowserEvents_DownloadStartedEventHandler with the event interface, so the ref
        /// cancel parameter works the same whichever surface the handler is attached to.
        /// </summary>
        public virtual extern event _DBrowserEvents_DownloadStartedEventHandler DownloadStarted;
        public virtual extern event _DBrowserEvents_StatusChangedEventHandler StatusChanged;
        public virtual extern event _DBrowserEvents_NavStateChangedEventHandler NavStateChanged;
        public virtual extern event _DBrowserEvents_FocusTakenEventHandler FocusTaken;
        public virtual extern event _DBrowserEvents_FocusSetEventHandler FocusSet;
        public virtual extern event _DBrowserEvents_ContentsSizeChangedEventHandler ContentsSizeChanged;
        /// <summary>
        /// PropertyGet, EventGet and their setters use the delegates declared in this namespace,
        /// whose marshalling attributes decide how names, values and callbacks cross the boundary.
        /// </summary>
        public virtual extern event _DBrowserEvents_PropertyGetEventHandler PropertyGet;
        public virtual extern event _DBrowserEvents_PropertySetEventHandler PropertySet;
        public virtual extern event _DBrowserEvents_AsyncPropertyGetEventHandler AsyncPropertyGet;
        public virtual extern event _DBrowserEvents_AsyncPropertySetEventHandler AsyncPropertySet;
        public virtual extern event _DBrowserEvents_EventGetEventHandler EventGet;
        public virtual extern event _DBrowserEvents_EventSetEventHandler EventSet;
        public virtual extern event _DBrowserEvents_JSContextCreatedEventHandler JSContextCreated;
        public virtual extern event _DBrowserEvents_JSContextReleasedEventHandler JSContextReleased;
        public virtual extern event _DBrowserEvents_AfterCreatedEventHandler AfterCreated;
    }

    /// <summary>
    /// The events of _DBrowserEvents_Event, each attached and detached through the provider's
    /// add_ and remove_ methods.
    /// </summary>
    internal sealed partial class _DBrowserEvents_EventProvider
    {
        /// <summary>
        /// Explicit implementations are reachable only through a _DBrowserEvents_Event reference,
        /// which is how the ComEventInterface attribute on that interface leads to this provider.
        /// </summary>
        event _DBrowserEvents_AddressChangedEventHandler _DBrowserEvents_Event.AddressChanged
        {
            // Each accessor passes the handler on unchanged; the accessors themselves store
            // nothing.
            add { add_AddressChanged(value); }
            // Delegate equality is by target and method, so a new lambda written the same way is a
            // different delegate from one attached earlier.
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
        /// <summary>
        /// DownloadStarted handlers receive cancel by reference; with several handlers attached,
        /// each sees the value left by the one before, and the last one's write stands.
        /// </summary>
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
        /// PropertyGet and EventGet carry an out value: with several handlers attached, each runs
        /// in turn, and the value assigned by the last one is the one returned.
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
        /// <summary>
        /// The async variants hand over success and failure callbacks instead of returning a value,
        /// so a handler can answer after it has returned.
        /// </summary>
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
        /// AfterCreated is the last of the thirty accessor pairs, one for each event of
        /// _DBrowserEvents_Event.
        /// </summary>
        event _DBrowserEvents_AfterCreatedEventHandler _DBrowserEvents_Event.AfterCreated
        {
            add { add_AfterCreated(value); }
            remove { remove_AfterCreated(value); }
        }
    }
}
