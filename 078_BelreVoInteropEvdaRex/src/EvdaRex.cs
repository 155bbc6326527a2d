namespace BelreVo.Interop.EvdaRex
{
    using System;
    using System.Collections;
    using System.Reflection;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;
    using System.Runtime.InteropServices.ComTypes;
    using System.Threading;

    /// <summary>
    /// There is one sink per subscribed handler. Each sink forwards only the event whose delegate
    /// it holds, so the other callback does nothing.
    /// </summary>
    [ClassInterface(ClassInterfaceType.None), TypeLibType(TypeLibTypeFlags.FHidden)]
    public sealed class _IFDFEvents_SinkHelper : _IFDFEvents
    {
        public _IFDFEvents_OnMessageEventHandler m_OnMessageDelegate;
        public _IFDFEvents_OnControlEventHandler m_OnControlDelegate;
        /// <summary>
        /// This holds the cookie returned by Advise. It stays zero only until Advise succeeds.
        /// </summary>
        public int m_dwCookie;
        
        public void OnMessage(int a, RT_Message b)
        {
            // A sink made for OnControl leaves m_OnMessageDelegate null, so incoming messages are
            // dropped here.
            if (this.m_OnMessageDelegate != null)
            {
                this.m_OnMessageDelegate(a, b);
            }
        }

        public void OnControl(bool a, RT_Message b)
        {
            if (this.m_OnControlDelegate != null)
            {
                this.m_OnControlDelegate(a, b);
            }
        }
        
        internal _IFDFEvents_SinkHelper()
        {
            this.m_dwCookie = 0;
            this.m_OnMessageDelegate = null;
            this.m_OnControlDelegate = null;
        }
    }

    /// <summary>
    /// The COM coclass is imported, so the runtime creates the native object and routes its events
    /// through the event interface named in ComSourceInterfaces.
    /// </summary>
    [ComImport, ComSourceInterfaces(typeof(_IFDFEvents)),
        Guid("7CA1482D-CE46-49EB-8BEC-63481DC21F58"), ClassInterface(ClassInterfaceType.None),
        TypeLibType(TypeLibTypeFlags.FCanCreate)]
    public partial class FDFClass : IFDF, FDF, _IFDFEvents_Event
    {
        /// <summary>
        /// Each DispId has to match the native dispatch member. Renumbering one sends calls to a
        /// different native method.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall), DispId(2)]
        public virtual extern void connect([In] bool async_connect = false);
        [MethodImpl(MethodImplOptions.InternalCall), DispId(3)]
        public virtual extern void disconnect([In] bool keep_registration = false);
        [MethodImpl(MethodImplOptions.InternalCall), DispId(4)]
        public virtual extern bool is_connected();
        /// <summary>
        /// The returned int is the tag that cancel takes. When is_pending is set, the data arrives
        /// later through OnMessage instead of right away.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall), DispId(5)]
        public virtual extern int request([In, MarshalAs(UnmanagedType.BStr)] string service, [In, MarshalAs(UnmanagedType.BStr)] string key, [In, Optional, DefaultParameterValue(false)] bool snapshot_only, [In, Optional, DefaultParameterValue(""), MarshalAs(UnmanagedType.BStr)] string options, [Optional, DefaultParameterValue(false)] out bool is_pending);
        [MethodImpl(MethodImplOptions.InternalCall), DispId(6)]
        public virtual extern void cancel([In] int tag);
        [MethodImpl(MethodImplOptions.InternalCall), DispId(7)]
        public virtual extern void load_field_map([In, MarshalAs(UnmanagedType.BStr)] string filename);
        [MethodImpl(MethodImplOptions.InternalCall), DispId(8)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern string get_field_name([In] int fid);
        [MethodImpl(MethodImplOptions.InternalCall), DispId(9)]
        public virtual extern FieldType get_field_type([In] int fid);
        [MethodImpl(MethodImplOptions.InternalCall), DispId(10)]
        public virtual extern void load_properties([In, MarshalAs(UnmanagedType.BStr)] string uri, [In] bool append = false);
        [MethodImpl(MethodImplOptions.InternalCall), DispId(11)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern string get_property([In, MarshalAs(UnmanagedType.BStr)] string name, [In, MarshalAs(UnmanagedType.BStr)] string def_val = "");
        [MethodImpl(MethodImplOptions.InternalCall), DispId(12)]
        public virtual extern void set_property([In, MarshalAs(UnmanagedType.BStr)] string name, [In, MarshalAs(UnmanagedType.BStr)] string value);
        [MethodImpl(MethodImplOptions.InternalCall), DispId(13)]
        public virtual extern void log_open([In, MarshalAs(UnmanagedType.BStr)] string file, [In] bool append = false);
        [MethodImpl(MethodImplOptions.InternalCall), DispId(14)]
        public virtual extern void log_close();
        [MethodImpl(MethodImplOptions.InternalCall), DispId(15)]
        public virtual extern RT_LogLevel log_level([In] RT_LogLevel new_level);
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x10)]
        public virtual extern void log([In] RT_LogLevel severity, [In, MarshalAs(UnmanagedType.BStr)] string msg);
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x11)]
        [return: MarshalAs(UnmanagedType.Interface)]
        public virtual extern RT_Message get_services();
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x12)]
        public virtual extern void workstation_connect([In, MarshalAs(UnmanagedType.BStr)] string user, [In, MarshalAs(UnmanagedType.BStr)] string passwd = "", [In] bool async_connect = false);
    }

    internal sealed partial class _IFDFEvents_EventProvider : _IFDFEvents_Event, IDisposable
    {
        /// <summary>
        /// The container is held by weak reference so that subscribing does not create a reference
        /// cycle with the COM object.
        /// </summary>
        private WeakReference m_wkConnectionPointContainer;
        private ArrayList m_aEventSinkHelpers;
        private IConnectionPoint m_ConnectionPoint;
        
        private void Init()
        {
            IConnectionPoint point = null;
            // This is the IID of the outgoing event interface. FindConnectionPoint looks up the
            // matching connection point on the source object.
            Guid gUID = new Guid(new byte[] { 0x42, 0x43, 0xca, 0xef, 0x29, 0xb3, 0x42, 0x40, 0xb5, 0xe9, 0x8d, 0xa9, 0x3d, 0x98, 170, 0x80 });
            ((IConnectionPointContainer) this.m_wkConnectionPointContainer.Target).FindConnectionPoint(ref gUID, out point);
            this.m_ConnectionPoint = (IConnectionPoint) point;
            this.m_aEventSinkHelpers = new ArrayList();
        }

        public void add_OnMessage(_IFDFEvents_OnMessageEventHandler handler)
        {
            bool lockTaken = false;
            try
            {
                // Add and remove both lock on the provider itself. The list and the connection
                // point field then change together, with no other thread seeing them half updated.
                Monitor.Enter(this, ref lockTaken);
                // The connection point is acquired lazily on the first subscription of either
                // event kind. It is acquired again after every handler has been removed.
                if (this.m_ConnectionPoint == null)
                {
                    this.Init();
                }
                _IFDFEvents_SinkHelper helper = new _IFDFEvents_SinkHelper();
                int pdwCookie = 0;
                // Advise is called before the cookie and delegate are stored on the helper. If
                // Advise throws, the helper is never added to the list.
                this.m_ConnectionPoint.Advise(helper, out pdwCookie);
                // The cookie identifies this sink to the connection point, and Unadvise needs it
                // to detach the sink.
                helper.m_dwCookie = pdwCookie;
                helper.m_OnMessageDelegate = handler;
                this.m_aEventSinkHelpers.Add(helper);
            }
            finally
            {
                if (lockTaken)
                {
                    Monitor.Exit(this);
                }
            }
        }

        public void remove_OnMessage(_IFDFEvents_OnMessageEventHandler handler)
        {
            bool lockTaken = false;
            try
            {
                Monitor.Enter(this, ref lockTaken);
                // The sink list is null until the first add, and again after the last remove.
                // Removing a handler then does nothing and raises no error.
                if (this.m_aEventSinkHelpers != null)
                {
                    int count = this.m_aEventSinkHelpers.Count;
                    for (int i = 0; i < count; i++)
                    {
                        _IFDFEvents_SinkHelper helper = (_IFDFEvents_SinkHelper) this.m_aEventSinkHelpers[i];
                        // Delegate equality matches by target and method, so the first equal
                        // handler found is removed. Adding the same handler twice creates two
                        // sinks, and each remove takes out only one of them.
                        if ((helper.m_OnMessageDelegate != null) && helper.m_OnMessageDelegate.Equals(handler))
                        {
                            // The loop breaks right after RemoveAt. Because of that, the count
                            // captured before the loop is never used against the shrunken list.
                            this.m_aEventSinkHelpers.RemoveAt(i);
                            this.m_ConnectionPoint.Unadvise(helper.m_dwCookie);
                            // Only the last sink left releases the connection point. While other
                            // handlers are still advised, the shared connection point has to stay
                            // alive for them.
                            if (count > 1)
                            {
                                break;
                            }
                            // After the last handler goes, the connection point is released and
                            // both fields are cleared. The next add then calls Init again and
                            // reacquires it.
                            Marshal.ReleaseComObject(this.m_ConnectionPoint);
                            this.m_ConnectionPoint = null;
                            this.m_aEventSinkHelpers = null;
                            break;
                        }
                    }
                }
            }
            finally
            {
                if (lockTaken)
                {
                    Monitor.Exit(this);
                }
            }
        }

        public void add_OnControl(_IFDFEvents_OnControlEventHandler handler)
        {
            bool lockTaken = false;
            try
            {
                Monitor.Enter(this, ref lockTaken);
                if (this.m_ConnectionPoint == null)
                {
                    this.Init();
                }
                _IFDFEvents_SinkHelper helper = new _IFDFEvents_SinkHelper();
                int pdwCookie = 0;
                this.m_ConnectionPoint.Advise(helper, out pdwCookie);
                helper.m_dwCookie = pdwCookie;
                helper.m_OnControlDelegate = handler;
                this.m_aEventSinkHelpers.Add(helper);
            }
            finally
            {
                if (lockTaken)
                {
                    Monitor.Exit(this);
                }
            }
        }

        public void remove_OnControl(_IFDFEvents_OnControlEventHandler handler)
        {
            bool lockTaken = false;
            try
            {
                Monitor.Enter(this, ref lockTaken);
                if (this.m_aEventSinkHelpers != null)
                {
                    int count = this.m_aEventSinkHelpers.Count;
                    for (int i = 0; i < count; i++)
                    {
                        _IFDFEvents_SinkHelper helper = (_IFDFEvents_SinkHelper) this.m_aEventSinkHelpers[i];
                        if ((helper.m_OnControlDelegate != null) && helper.m_OnControlDelegate.Equals(handler))
                        {
                            this.m_aEventSinkHelpers.RemoveAt(i);
                            this.m_ConnectionPoint.Unadvise(helper.m_dwCookie);
                            if (count > 1)
                            {
                                break;
                            }
                            Marshal.ReleaseComObject(this.m_ConnectionPoint);
                            this.m_ConnectionPoint = null;
                            this.m_aEventSinkHelpers = null;
                            break;
                        }
                    }
                }
            }
            finally
            {
                if (lockTaken)
                {
                    Monitor.Exit(this);
                }
            }
        }
        
        public _IFDFEvents_EventProvider(object source)
        {
            // The source is held weakly, so this provider does not keep the COM object alive. The
            // cast fails at construction if the source is not a connection point container.
            this.m_wkConnectionPointContainer = new WeakReference((IConnectionPointContainer) source, false);
        }
        
        public void Dispose()
        {
            typeof(object).GetMethod("Finalize", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(this, null);
            GC.SuppressFinalize(this);
        }
    }
}
