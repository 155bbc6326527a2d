/*
 * Declares the managed side of a COM component: event sinks and event providers, a creatable
 * button class, a context menu class, two enums and several imported interfaces. Adding a handler
 * makes the provider look up the connection point through a weakly held container, then hand a new
 * sink to Advise and keep the returned cookie on that sink. The COM source then calls the sink,
 * and the sink invokes the stored delegate. Removing a handler matches the delegate, calls
 * Unadvise with the cookie, and releases the connection point once no sink is left. In the
 * IUnknown-based interfaces, declaration order gives the vtable order, so members must not be
 * reordered.
 */
namespace BelreVo.Interop.MelsaTor
{
    using System;
    using System.Runtime.InteropServices;

    /// <summary>
    /// Sink handed to the COM source through Advise; the source calls OnClick through
    /// _IButtonEvents, and ClassInterfaceType.None keeps COM from seeing any class interface
    /// besides that one.
    /// </summary>
    [TypeLibType(TypeLibTypeFlags.FHidden)]
    [ClassInterface(ClassInterfaceType.None)]
    public sealed class _IButtonEvents_SinkHelper : _IButtonEvents
    {
        /// <summary>
        /// Set by add_OnClick only after Advise has returned; remove_OnClick matches handlers
        /// against this field.
        /// </summary>
        public _IButtonEvents_OnClickEventHandler m_OnClickDelegate;
        /// <summary>
        /// Cookie from Advise; remove_OnClick passes it to Unadvise to detach this exact sink. It
        /// stays 0 until add_OnClick stores it.
        /// </summary>
        public int m_dwCookie;

        /// <summary>
        /// add_OnClick calls Advise before it assigns the delegate, so a call arriving in that gap
        /// finds null here and does nothing.
        /// </summary>
        public void OnClick()
        {
            if (this.m_OnClickDelegate == null)
                return;
            this.m_OnClickDelegate();
        }

        /// <summary>
        /// Internal, so outside code cannot build a sink that has no cookie and no delegate.
        /// </summary>
        internal _IButtonEvents_SinkHelper()
        {
            this.m_dwCookie = 0;
            this.m_OnClickDelegate = null;
        }
    }
}

namespace BelreVo.Interop.MelsaTor
{
    using System;
    using System.Runtime.InteropServices;
    using System.Runtime.InteropServices.ComTypes;
    using System.Threading;
    using System.Collections;
    internal sealed partial class _IButtonEvents_EventProvider : _IButtonEvents_Event, IDisposable
    {
        /// <summary>
        /// Held weakly so this provider does not keep the container alive; Init reads Target, so
        /// the container must still be alive at the first add.
        /// </summary>
        private WeakReference m_wkConnectionPointContainer;
        /// <summary>
        /// One sink per successful add call; null before the first add and again after the last
        /// remove.
        /// </summary>
        private ArrayList m_aEventSinkHelpers;
        /// <summary>
        /// Null means there is no connection point yet, or it was released, and the next add runs
        /// Init again.
        /// </summary>
        private IConnectionPoint m_ConnectionPoint;

        /// <summary>
        /// Asks the container for the connection point of the event interface named by riid, then
        /// starts an empty sink list; add_OnClick calls it only while holding the lock.
        /// </summary>
        private void Init()
        {
            IConnectionPoint connectionPoint = null;
            // Interface identifier of the outgoing event interface, built from sixteen bytes and
            // passed by ref to FindConnectionPoint.
            Guid riid = new Guid(new byte[16]
            {
                (byte) 251,
                (byte) 31,
                (byte) 138,
                (byte) 214,
                (byte) 173,
                (byte) 172,
                (byte) 117,
                (byte) 72,
                (byte) 148,
                (byte) 176,
                (byte) 218,
                (byte) 124,
                (byte) 206,
                (byte) 100,
                (byte) 154,
                (byte) 194
            });
            ((IConnectionPointContainer)this.m_wkConnectionPointContainer.Target).FindConnectionPoint(ref riid, out connectionPoint);
            this.m_ConnectionPoint = connectionPoint;
            this.m_aEventSinkHelpers = new ArrayList();
        }

        /// <summary>
        /// Each call advises a new sink, even when the same delegate was added before. Adding one
        /// delegate twice gives two sinks, so each click runs it twice, and one remove call takes
        /// away only one of them.
        /// </summary>
        public void add_OnClick(_IButtonEvents_OnClickEventHandler handler)
        {
            bool lockTaken = false;
            try
            {
                // Locking on this keeps add and remove from working on m_ConnectionPoint and the
                // list at the same moment.
                Monitor.Enter(this, ref lockTaken);
                if (this.m_ConnectionPoint == null)
                    this.Init();
                _IButtonEvents_SinkHelper events_SinkHelper = new _IButtonEvents_SinkHelper();
                int pdwCookie = 0;
                // If Advise throws, the sink never reaches the list and the finally block still
                // releases the lock.
                this.m_ConnectionPoint.Advise(events_SinkHelper, out pdwCookie);
                events_SinkHelper.m_dwCookie = pdwCookie;
                events_SinkHelper.m_OnClickDelegate = handler;
                // Only sinks recorded here can be found and unadvised by remove_OnClick.
                this.m_aEventSinkHelpers.Add(events_SinkHelper);
            }
            finally
            {
                if (lockTaken)
                    Monitor.Exit(this);
            }
        }

        /// <summary>
        /// Walks the list from index 0 and detaches only the first sink whose delegate equals
        /// handler. For three sinks with the match at index 1, index 0 fails, index 1 is removed
        /// and unadvised, and the connection point stays because count was 3. A handler that is not
        /// found leaves everything unchanged.
        /// </summary>
        public void remove_OnClick(_IButtonEvents_OnClickEventHandler handler)
        {

            bool lockTaken = false;
            try
            {
                Monitor.Enter(this, ref lockTaken);
                if (this.m_aEventSinkHelpers == null)
                    return;
                // Count is read before RemoveAt, so count <= 1 below means the list has just
                // become empty.
                int count = this.m_aEventSinkHelpers.Count;
                int index = 0;
                if (0 >= count)
                    return;

                while (true)
                {
                    _IButtonEvents_SinkHelper events_SinkHelper = (_IButtonEvents_SinkHelper)this.m_aEventSinkHelpers[index];
                    // Delegate.Equals compares the target and method, so a new delegate wrapping
                    // the same method on the same object still matches.
                    if (events_SinkHelper.m_OnClickDelegate != null && events_SinkHelper.m_OnClickDelegate.Equals(handler))
                    {
                        this.m_aEventSinkHelpers.RemoveAt(index);
                        // After Unadvise the source stops calling this sink.
                        this.m_ConnectionPoint.Unadvise(events_SinkHelper.m_dwCookie);
                        // Once the last sink is gone, the provider releases the connection point
                        // and nulls both fields, so the next add starts again from Init.
                        if (count <= 1)
                        {
                            // Drops this wrapper's reference on the COM connection point.
                            Marshal.ReleaseComObject(this.m_ConnectionPoint);
                            this.m_ConnectionPoint = null;
                            this.m_aEventSinkHelpers = (ArrayList)null;
                            break;
                        }
                        else
                            break;
                    }
                    else
                    {
                        // Reaching count without a match ends the loop and leaves every sink in
                        // place.
                        ++index;
                        if (index >= count)
                            break;
                    }
                }
            }
            finally
            {
                if (lockTaken)
                    Monitor.Exit(this);
            }
        }

        /// <summary>
        /// The cast throws InvalidCastException when container does not implement
        /// IConnectionPointContainer. The connection point itself is looked up later, on the first
        /// add.
        /// </summary>
        public _IButtonEvents_EventProvider(object container)
        {
            this.m_wkConnectionPointContainer = new WeakReference((IConnectionPointContainer)container);
        }

        /// <summary>
        /// Runs the finalization logic at once, and GC.SuppressFinalize keeps the runtime from
        /// running it again later.
        /// </summary>
        public void Dispose()
        {
            this.Finalize();
            GC.SuppressFinalize(this);
        }
    }
}

namespace BelreVo.Interop.MelsaTor
{
    using System;
    using System.Runtime.InteropServices;

    /// <summary>
    /// Menu counterpart of the button sink: the COM source calls OnClose, which forwards to
    /// m_OnCloseDelegate.
    /// </summary>
    [TypeLibType(TypeLibTypeFlags.FHidden)]
    [ClassInterface(ClassInterfaceType.None)]
    public sealed class _IMenuEvents_SinkHelper : _IMenuEvents
    {
        /// <summary>
        /// Assigned by add_OnClose after Advise; matched by remove_OnClose.
        /// </summary>
        public _IMenuEvents_OnCloseEventHandler m_OnCloseDelegate;
        /// <summary>
        /// Cookie that remove_OnClose passes to Unadvise.
        /// </summary>
        public int m_dwCookie;

        /// <summary>
        /// A null delegate means nothing runs, the same as in the button sink.
        /// </summary>
        public void OnClose()
        {
            if (this.m_OnCloseDelegate == null)
                return;
            this.m_OnCloseDelegate();
        }

        internal _IMenuEvents_SinkHelper()
        {
            this.m_dwCookie = 0;
            this.m_OnCloseDelegate = null;
        }
    }
}

namespace BelreVo.Interop.MelsaTor
{
    using System;
    using System.Runtime.InteropServices;
    using System.Runtime.InteropServices.ComTypes;
    using System.Threading;
    using System.Collections;
    internal sealed partial class _IMenuEvents_EventProvider : _IMenuEvents_Event, IDisposable
    {
        /// <summary>
        /// Weak reference to the container, read once per Init.
        /// </summary>
        private WeakReference m_wkConnectionPointContainer;
        /// <summary>
        /// One entry per add_OnClose call; null when no handlers are attached.
        /// </summary>
        private ArrayList m_aEventSinkHelpers;
        /// <summary>
        /// Null triggers Init on the next add_OnClose.
        /// </summary>
        private IConnectionPoint m_ConnectionPoint;

        /// <summary>
        /// Looks up the connection point for the menu event interface and resets the sink list.
        /// </summary>
        private void Init()
        {
            IConnectionPoint connectionPoint = null;
            // Identifier of the menu's outgoing event interface.
            Guid riid = new Guid(new byte[16]
            {
                (byte) 175,
                (byte) 83,
                (byte) 115,
                (byte) 116,
                (byte) 122,
                (byte) 196,
                (byte) 71,
                (byte) 64,
                (byte) 173,
                (byte) 22,
                (byte) 157,
                (byte) 166,
                (byte) 66,
                (byte) 57,
                (byte) 253,
                (byte) 32
            });
            ((IConnectionPointContainer)this.m_wkConnectionPointContainer.Target).FindConnectionPoint(ref riid, out connectionPoint);
            this.m_ConnectionPoint = connectionPoint;
            this.m_aEventSinkHelpers = new ArrayList();
        }

        /// <summary>
        /// Same steps as add_OnClick: lazy Init, new sink, Advise, store the cookie and delegate,
        /// record the sink, all under the lock on this.
        /// </summary>
        public void add_OnClose(_IMenuEvents_OnCloseEventHandler handler)
        {
            bool lockTaken = false;

            try
            {
                Monitor.Enter(this, ref lockTaken);
                if (this.m_ConnectionPoint == null)
                    this.Init();
                _IMenuEvents_SinkHelper events_SinkHelper = new _IMenuEvents_SinkHelper();

                int pdwCookie = 0;
                this.m_ConnectionPoint.Advise(events_SinkHelper, out pdwCookie);
                events_SinkHelper.m_dwCookie = pdwCookie;
                events_SinkHelper.m_OnCloseDelegate = handler;
                this.m_aEventSinkHelpers.Add(events_SinkHelper);
            }
            finally
            {
                if (lockTaken)
                    Monitor.Exit(this);
            }
        }

        /// <summary>
        /// Removes only the first sink whose delegate equals handler, and unadvises it with its
        /// cookie.
        /// </summary>
        public void remove_OnClose(_IMenuEvents_OnCloseEventHandler handler)
        {

            bool lockTaken = false;

            try
            {
                Monitor.Enter(this, ref lockTaken);
                if (this.m_aEventSinkHelpers == null)
                    return;
                // Captured before removal, so the check below sees the size from before RemoveAt.
                int count = this.m_aEventSinkHelpers.Count;
                int index = 0;
                if (0 >= count)
                    return;

                while (true)
                {
                    _IMenuEvents_SinkHelper events_SinkHelper = (_IMenuEvents_SinkHelper)this.m_aEventSinkHelpers[index];
                    if (events_SinkHelper.m_OnCloseDelegate != null && events_SinkHelper.m_OnCloseDelegate.Equals(handler))
                    {
                        this.m_aEventSinkHelpers.RemoveAt(index);
                        this.m_ConnectionPoint.Unadvise(events_SinkHelper.m_dwCookie);
                        // The last sink has been removed, so the connection point is released and
                        // the next add calls Init again.
                        if (count <= 1)
                        {
                            Marshal.ReleaseComObject(this.m_ConnectionPoint);
                            this.m_ConnectionPoint = null;
                            this.m_aEventSinkHelpers = (ArrayList)null;
                            break;
                        }
                        else
                            break;
                    }
                    else
                    {
                        // Stops after the final entry when nothing matched.
                        ++index;
                        if (index >= count)
                            break;
                    }
                }
            }
            finally
            {
                if (lockTaken)
                    Monitor.Exit(this);
            }
        }

        /// <summary>
        /// Throws InvalidCastException at once if the container has no connection points.
        /// </summary>
        public _IMenuEvents_EventProvider(object container)
        {
            this.m_wkConnectionPointContainer = new WeakReference((IConnectionPointContainer)container);
        }

        /// <summary>
        /// Same pattern as the button provider: run finalization now, then suppress the runtime's
        /// own call.
        /// </summary>
        public void Dispose()
        {
            this.Finalize();
            GC.SuppressFinalize(this);
        }
    }
}

namespace BelreVo.Interop.MelsaTor
{
    using System.Runtime.InteropServices;
    using System.Runtime.CompilerServices;
    [ComImport]
    [ClassInterface(ClassInterfaceType.None)]
    [ComSourceInterfaces("BelreVo.Interop.MelsaTor._IButtonEvents\0")]
    [Guid("19854B05-A449-4081-9EE0-4C78F3937ABB")]
    [TypeLibType(TypeLibTypeFlags.FCanCreate)]
    public partial class ButtonClass : IButton, Button, _IButtonEvents_Event, IMenuItem
    {
        /// <summary>
        /// The runtime carries out the call on the COM object; the DispId is the same as on
        /// IButton.Click.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        [DispId(1610743808)]
        public virtual extern void Click();

        /// <summary>
        /// The BSTR that comes back from COM is marshaled into a managed string.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern string GetCaption();
    }
}

namespace BelreVo.Interop.MelsaTor
{
    /// <summary>
    /// Values run from 0 to 3. SEND (1) combined with RECV (2) gives 3, the value of SEND_AND_RECV,
    /// but the enum is not marked as flags.
    /// </summary>
    public enum ComponentBroadcastMode_t
    {
        NONE,
        SEND,
        RECV,
        SEND_AND_RECV,
    }
}

namespace BelreVo.Interop.MelsaTor
{
    /// <summary>
    /// Values are positions counted from 0, for example HEIGHT = 2 and WIDTH = 3, and the COM side
    /// receives them as keys to the Property indexers. Inserting or reordering members changes
    /// those numbers.
    /// </summary>
    public enum ComponentProperties_t
    {
        TOOLBAR_VISIBILITY,
        SCROLLBAR_VISIBILITY,
        HEIGHT,
        WIDTH,
        TITLEBAR_NAME,
        HOME_EXCHANGE,
        BRITISH_CURRENCY_USE_PENCE,
        TIME_ZONE,
        USE_LOCAL_TIME_ZONE,
        USE_EXCHANGE_TIME,
        UP_COLOR,
        DOWN_COLOR,
        FLASH_UPTICK_COLOR,
        FLASH_DOWNTICK_COLOR,
        MAIN_FRAME_HANDLE,
        TA_PRIMARY_IDENTIFIERS_ONLY,
        DATE_FORMAT,
        LOCKED_STATE,
        NAVIGATION_MATCH_ALL,
        NAVIGATION_ENABLED,
        BROADCAST_MODE,
        ACTIVE_CHANNELS,
        SHORTCUTS,
        CHANNEL_AUDIT,
        BROADCAST_MENU_ITEMS,
        PLUGINAPP_FRAME_HANDLE,
        PORTFOLIO_BROADCAST_MODE,
    }
}

namespace BelreVo.Interop.MelsaTor
{
    using System.Runtime.InteropServices;
    using System.Runtime.CompilerServices;
    /// <summary>
    /// Show hands the Menu model to the COM object as an interface pointer. With PreserveSig, a
    /// failure HRESULT is not turned into an exception.
    /// </summary>
    [ComImport]
    [ClassInterface(ClassInterfaceType.None)]
    [Guid("74DB150B-3667-4A48-BEA8-B3EE857B435E")]
    [TypeLibType(TypeLibTypeFlags.FCanCreate)]
    public class ContextMenuClass : IBelreVoContextMenu, ContextMenu
    {
        [DispId(1)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        public virtual extern void Show([In] [MarshalAs(UnmanagedType.Interface)] Menu MenuModel);
    }
}

namespace BelreVo.Interop.MelsaTor
{
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;
    /// <summary>
    /// Every method returns its HRESULT as an int instead of throwing, so callers have to check it.
    /// Declaration order fixes the vtable slots.
    /// </summary>
    [ComImport]
    [TypeLibType(TypeLibTypeFlags.FOleAutomation)]
    [InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    [Guid("A1BFE1F7-C046-4E40-8374-CF29E0763F04")]
    public interface IArgsMap
    {
        /// <summary>
        /// value goes in and comes back by ref as a VARIANT, so the caller gets whatever the COM
        /// side writes.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig, MethodCodeType = MethodCodeType.Runtime)]
        int Read(string key, [In] [Out] ref object value);

        [MethodImpl(MethodImplOptions.PreserveSig, MethodCodeType = MethodCodeType.Runtime)]
        int Write(string key, object value);

        /// <summary>
        /// argName is filled by the COM side as an array of names.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig, MethodCodeType = MethodCodeType.Runtime)]
        int EnumArgs(out string[] argName);

        /// <summary>
        /// Reads into a caller-supplied VARIANT by ref, in the same way as Read.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig, MethodCodeType = MethodCodeType.Runtime)]
        int GetMutableProperties([In] [Out] ref object val);

        [MethodImpl(MethodImplOptions.PreserveSig, MethodCodeType = MethodCodeType.Runtime)]
        int SetMutableProperties(object val);

        [MethodImpl(MethodImplOptions.PreserveSig, MethodCodeType = MethodCodeType.Runtime)]
        int GetNavigationMatchProperties([In] [Out] ref object val);

        [MethodImpl(MethodImplOptions.PreserveSig, MethodCodeType = MethodCodeType.Runtime)]
        int SetNavigationMatchProperties(object val);
    }
}

namespace BelreVo.Interop.MelsaTor
{
    using System.Runtime.InteropServices;
    using System.Runtime.CompilerServices;
    /// <summary>
    /// A dual interface with no InterfaceType attribute, so it can be called through the vtable or
    /// through IDispatch by the DispId.
    /// </summary>
    [ComImport]
    [TypeLibType(TypeLibTypeFlags.FDual | TypeLibTypeFlags.FDispatchable)]
    [Guid("81610EBC-C0CB-4577-AB3C-713C09F59CD6")]
    public interface IButton
    {
        [DispId(1610743808)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        void Click();
    }
}

namespace BelreVo.Interop.MelsaTor
{
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;
    /// <summary>
    /// Dispatch-only, so Show is called through IDispatch using DispId 1.
    /// </summary>
    [ComImport]
    [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    [TypeLibType(TypeLibTypeFlags.FDispatchable)]
    [Guid("820A8D9C-F6DF-44EF-B790-809F8AB4E78A")]
    public interface IBelreVoContextMenu
    {
        [DispId(1)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        void Show([In] [MarshalAs(UnmanagedType.Interface)] Menu MenuModel);
    }
}

namespace BelreVo.Interop.MelsaTor
{
    using System.Runtime.InteropServices;
    using System.Runtime.CompilerServices;
    /// <summary>
    /// IUnknown-based and derived from IMelsaTorController, so its own slots come after the
    /// inherited ones in declaration order.
    /// </summary>
    [ComImport]
    [TypeLibType(TypeLibTypeFlags.FOleAutomation)]
    [Guid("85390932-45DD-42E8-909F-6789963DDB8E")]
    [InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    public interface IBelreVoMarqueePluginController : IMelsaTorController
    {
        /// <summary>
        /// Read-only; the BSTR is marshaled into a string.
        /// </summary>
        [DispId(1610678272)]
        string Caption { [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)] [return: MarshalAs(UnmanagedType.BStr)] get; }

        /// <summary>
        /// Read-only indexer keyed by ComponentProperties_t that returns a VARIANT as an object.
        /// </summary>
        [DispId(1610678273)]
        [IndexerName("Property")]
        object this[[In] ComponentProperties_t prop]
        {
            [return: MarshalAs(UnmanagedType.Struct)]
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
            get;
        }

        /// <summary>
        /// Read-only identifier string returned as a BSTR.
        /// </summary>
        [DispId(1610743808)]
        string ControllerID { [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)] [return: MarshalAs(UnmanagedType.BStr)] get; }

        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        void ManageShortcuts();

        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        void SendCurrentComponentAsEmail();

        /// <summary>
        /// Channel names go to COM as BSTRs.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        void SetBroadcastChannel([In] [MarshalAs(UnmanagedType.BStr)] string channelName);

        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        void RemoveBroadcastChannel([In] [MarshalAs(UnmanagedType.BStr)] string channelName);
    }
}

namespace BelreVo.Interop.MelsaTor
{
    using System;
    using System.Runtime.InteropServices;
    using System.Runtime.CompilerServices;
    /// <summary>
    /// IUnknown-based component interface; each member takes the next vtable slot in order.
    /// </summary>
    [ComImport]
    [Guid("F1C1C4E6-E08D-48C5-A66B-DA001F2A972B")]
    [InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    [TypeLibType(TypeLibTypeFlags.FOleAutomation)]
    public interface IMelsaTorComponent
    {
        /// <summary>
        /// msg goes in as a BSTR and the result comes back as a VARIANT.
        /// </summary>
        [return: MarshalAs(UnmanagedType.Struct)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        object Poke([In] [MarshalAs(UnmanagedType.BStr)] string msg);

        /// <summary>
        /// Write-only: the controller can be assigned but not read back through this interface.
        /// </summary>
        [DispId(1610678273)]
        IMelsaTorController MelsaTorController { [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)] [param: In] [param: MarshalAs(UnmanagedType.Interface)] set; }

        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        void UpdateSymbol([In] [MarshalAs(UnmanagedType.BStr)] string symbol);

        /// <summary>
        /// Both sides use VARIANT_BOOL, where -1 means true and 0 means false.
        /// </summary>
        [return: MarshalAs(UnmanagedType.VariantBool)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        bool CanClose([In] [MarshalAs(UnmanagedType.VariantBool)] bool hostSavePending);

        /// <summary>
        /// symbols has to be a SAFEARRAY of BSTR, that is, an array of strings.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        void UpdateSymbols([In] [MarshalAs(UnmanagedType.SafeArray, SafeArraySubType = VarEnum.VT_BSTR)] Array symbols);

        /// <summary>
        /// Write-only indexer, the setter partner of the controller's read-only Property indexer.
        /// </summary>
        [DispId(1610678277)]
        [IndexerName("Property")]
        object this[[In] ComponentProperties_t prop] { [param: In] [param: MarshalAs(UnmanagedType.Struct)] [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)] set; }

        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        void Print();

        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        void Download();

        /// <summary>
        /// The window handle travels as a 32-bit unsigned value, and the cursor position as two
        /// signed ints.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        void NotifyActivate([In] [MarshalAs(UnmanagedType.VariantBool)] bool activated, [In] uint message, [In] uint hwnd, [In] int cursorX, [In] int cursorY);

        /// <summary>
        /// Takes a ZoomAction_t value.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        void Zoom([In] ZoomAction_t action);

        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        void RefreshData();

        /// <summary>
        /// The property map goes over as an interface pointer.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        void UpdateProperties([In] [MarshalAs(UnmanagedType.Interface)] IArgsMap props);

        /// <summary>
        /// Write-only: a property map can be given to the component but not read back here.
        /// </summary>
        [DispId(1610678284)]
        IArgsMap PropertyBag { [param: In] [param: MarshalAs(UnmanagedType.Interface)] [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)] set; }

        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        void Save();

        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        void OpenOptionsDialog();

        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        void OpenSelectedDocument();
    }
}

namespace BelreVo.Interop.MelsaTor
{
    using System;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;
    /// <summary>
    /// For an IUnknown-based imported interface, the runtime does not lay out inherited methods in
    /// the derived vtable. Every base member is therefore declared again with new, in the base
    /// order, ahead of the added member.
    /// </summary>
    [ComImport]
    [InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    [Guid("759C50D3-F2B2-45EA-AFEE-BFB09630CA3E")]
    public interface IMelsaTorComponent2 : IMelsaTorComponent
    {
        [return: MarshalAs(UnmanagedType.Struct)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        new object Poke([In] [MarshalAs(UnmanagedType.BStr)] string msg);

        /// <summary>
        /// Redeclared with the base's DispId so the slot and dispatch identity stay the same.
        /// </summary>
        [DispId(1610678273)]
        new IMelsaTorController MelsaTorController { [param: MarshalAs(UnmanagedType.Interface), In] [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)] set; }

        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        new void UpdateSymbol([In] [MarshalAs(UnmanagedType.BStr)] string symbol);

        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        new bool CanClose([In] [MarshalAs(UnmanagedType.VariantBool)] bool hostSavePending);

        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        new void UpdateSymbols([In] [MarshalAs(UnmanagedType.SafeArray, SafeArraySubType = VarEnum.VT_BSTR)] Array symbols);

        [IndexerName("Property")]
        [DispId(1610678277)]
        new object this[[In] ComponentProperties_t prop] { [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)] [param: MarshalAs(UnmanagedType.Struct), In] set; }

        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        new void Print();

        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        new void Download();

        /// <summary>
        /// Same parameters and marshaling as the base declaration, so the vtable slot receives
        /// identical arguments.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        new void NotifyActivate([MarshalAs(UnmanagedType.VariantBool), In] bool activated, [In] uint message, [In] uint hwnd, [In] int cursorX, [In] int cursorY);

        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        new void Zoom([In] ZoomAction_t action);

        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        new void RefreshData();

        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        new void UpdateProperties([MarshalAs(UnmanagedType.Interface), In] IArgsMap props);

        [DispId(1610678284)]
        new IArgsMap PropertyBag { [param: MarshalAs(UnmanagedType.Interface), In] [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)] set; }

        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        new void Save();

        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        new void OpenOptionsDialog();

        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        new void OpenSelectedDocument();

        /// <summary>
        /// The one member added beyond the base interface, taking the last slot; the portfolio
        /// names go over as a SAFEARRAY of VARIANT.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        void SetActivePortfolios([In] [MarshalAs(UnmanagedType.SafeArray, SafeArraySubType = VarEnum.VT_VARIANT)] Array portfolioNames);
    }
}
