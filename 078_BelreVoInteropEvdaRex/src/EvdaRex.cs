/*
 * Connects a feed object to managed callers in two directions. Calls go through FDFClass, which
 * creates a server object from an assembly-qualified type name and passes every IFDF method to it
 * unchanged. Events go through _IFDFEvents_EventProvider, which finds the connection point on a
 * source object the first time a handler is added. For each handler it then advises a new
 * _IFDFEvents_SinkHelper, and that helper passes the callbacks to the handler's delegate. One lock
 * guards the provider's list of helpers and its connection point, and both are dropped when the
 * last helper is removed.
 */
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
    /// One helper is created for each subscribed handler, and only one of its two delegate fields
    /// is ever set. The provider keeps the cookie so it can unadvise this exact sink later.
    /// </summary>
    [ClassInterface(ClassInterfaceType.None), TypeLibType(TypeLibTypeFlags.FHidden)]
    public sealed class _IFDFEvents_SinkHelper : _IFDFEvents
    {
        public _IFDFEvents_OnMessageEventHandler m_OnMessageDelegate;
        public _IFDFEvents_OnControlEventHandler m_OnControlDelegate;
        /// <summary>
        /// Cookie returned by IConnectionPoint.Advise, which is needed to pass to Unadvise when the
        /// handler is removed.
        /// </summary>
        public int m_dwCookie;
        
        public void OnMessage(int a, RT_Message b)
        {
            // A helper that was advised for OnControl has no message delegate, so it ignores
            // OnMessage callbacks here.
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
        
        /// <summary>
        /// Internal, so only the provider creates helpers; it fills the cookie and the delegate
        /// after Advise returns.
        /// </summary>
        internal _IFDFEvents_SinkHelper()
        {
            this.m_dwCookie = 0;
            this.m_OnMessageDelegate = null;
            this.m_OnControlDelegate = null;
        }
    }

    /// <summary>
    /// The feed's coclass. This program has no COM runtime: the class is managed and hands each
    /// call to the feed server registered for it on this machine (here
    /// BelreVo.Interop.EvdaRex.Feed), as COM would hand it to the native server.
    /// </summary>
    [Guid("7CA1482D-CE46-49EB-8BEC-63481DC21F58"), ClassInterface(ClassInterfaceType.None),
        TypeLibType(TypeLibTypeFlags.FCanCreate)]
    public partial class FDFClass : IFDF, FDF, _IFDFEvents_Event
    {
        /// <summary>
        /// Assembly-qualified name: the type name comes first, then the assembly it is loaded from.
        /// </summary>
        private const string FeedServer = "BelreVo.Interop.EvdaRex.Feed.StandInFeed, BelreVo.Interop.EvdaRex.Feed";
        /// <summary>
        /// Runs once for each FDFClass instance during construction, so each instance gets its own
        /// server. Type.GetType with throwOnError true throws if the type cannot be loaded, and the
        /// cast throws InvalidCastException if the type does not implement FDF.
        /// </summary>
        private readonly FDF _server = (FDF)System.Activator.CreateInstance(System.Type.GetType(FeedServer, true));

        /// <summary>
        /// Default parameter values are bound at the call site from the static type. Callers that
        /// go through the FDF interface get that interface's defaults, not these.
        /// </summary>
        public virtual void connect(bool async_connect = false) => _server.connect(async_connect);
        public virtual void disconnect(bool keep_registration = false) => _server.disconnect(keep_registration);
        public virtual bool is_connected() => _server.is_connected();
        /// <summary>
        /// The server sets is_pending directly through the forwarded out parameter.
        /// </summary>
        public virtual int request(string service, string key, bool snapshot_only, string options, out bool is_pending) =>
            _server.request(service, key, snapshot_only, options, out is_pending);
        public virtual void cancel(int tag) => _server.cancel(tag);
        public virtual void load_field_map(string filename) => _server.load_field_map(filename);
        public virtual string get_field_name(int fid) => _server.get_field_name(fid);
        public virtual FieldType get_field_type(int fid) => _server.get_field_type(fid);
        public virtual void load_properties(string uri, bool append = false) => _server.load_properties(uri, append);
        public virtual string get_property(string name, string def_val = "") => _server.get_property(name, def_val);
        public virtual void set_property(string name, string value) => _server.set_property(name, value);
        public virtual void log_open(string file, bool append = false) => _server.log_open(file, append);
        public virtual void log_close() => _server.log_close();
        public virtual RT_LogLevel log_level(RT_LogLevel new_level) => _server.log_level(new_level);
        public virtual void log(RT_LogLevel severity, string msg) => _server.log(severity, msg);
        public virtual RT_Message get_services() => _server.get_services();
        public virtual void workstation_connect(string user, string passwd = "", bool async_connect = false) =>
            _server.workstation_connect(user, passwd, async_connect);
    }

    internal sealed partial class _IFDFEvents_EventProvider : _IFDFEvents_Event, IDisposable
    {
        /// <summary>
        /// Held weakly so the provider does not keep the source alive; once the source is
        /// collected, Target is null and Init cannot find a connection point.
        /// </summary>
        private WeakReference m_wkConnectionPointContainer;
        /// <summary>
        /// Holds the sink helpers for both events in one list. It stays null until Init runs and is
        /// reset to null when the last helper is removed.
        /// </summary>
        private ArrayList m_aEventSinkHelpers;
        /// <summary>
        /// A null value means the provider is not initialized, and the next add calls Init.
        /// </summary>
        private IConnectionPoint m_ConnectionPoint;
        
        private void Init()
        {
            IConnectionPoint point = null;
            // Identifies the event interface whose connection point is looked up.
            Guid gUID = new Guid(new byte[] { 0x42, 0x43, 0xca, 0xef, 0x29, 0xb3, 0x42, 0x40, 0xb5, 0xe9, 0x8d, 0xa9, 0x3d, 0x98, 170, 0x80 });
            ((IConnectionPointContainer) this.m_wkConnectionPointContainer.Target).FindConnectionPoint(ref gUID, out point);
            this.m_ConnectionPoint = point;
            // Creates a fresh empty list, which is why Init runs only while the connection point
            // is null.
            this.m_aEventSinkHelpers = new ArrayList();
        }

        public void add_OnMessage(_IFDFEvents_OnMessageEventHandler handler)
        {
            bool lockTaken = false;
            try
            {
                // All four add and remove methods lock on this instance, so they share one lock.
                Monitor.Enter(this, ref lockTaken);
                if (this.m_ConnectionPoint == null)
                {
                    this.Init();
                }
                _IFDFEvents_SinkHelper helper = new _IFDFEvents_SinkHelper();
                int pdwCookie = 0;
                // If Advise throws, the helper is never added to the list.
                this.m_ConnectionPoint.Advise(helper, out pdwCookie);
                helper.m_dwCookie = pdwCookie;
                // The delegate is assigned after Advise. A callback that arrives before this line
                // finds a null delegate and is dropped by the helper's null check.
                helper.m_OnMessageDelegate = handler;
                // Each add advises a separate sink, so adding the same handler twice needs two
                // removes.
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
                // When no handler has been added, or after the last one was removed, the list is
                // null and removing does nothing.
                if (this.m_aEventSinkHelpers != null)
                {
                    int count = this.m_aEventSinkHelpers.Count;
                    for (int i = 0; i < count; i++)
                    {
                        _IFDFEvents_SinkHelper helper = (_IFDFEvents_SinkHelper) this.m_aEventSinkHelpers[i];
                        // Delegate equality compares both target and method. The break below means
                        // only the first matching helper is removed.
                        if ((helper.m_OnMessageDelegate != null) && helper.m_OnMessageDelegate.Equals(handler))
                        {
                            this.m_aEventSinkHelpers.RemoveAt(i);
                            this.m_ConnectionPoint.Unadvise(helper.m_dwCookie);
                            // The count was taken before RemoveAt and includes helpers for both
                            // events. With two helpers, removing one leaves the connection point
                            // in place; removing the only one takes the release path below.
                            if (count > 1)
                            {
                                break;
                            }
                            // Releases the connection point and clears both fields, so a later add
                            // runs Init again.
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

        /// <summary>
        /// Works like add_OnMessage but sets the control delegate, using the same list and
        /// connection point.
        /// </summary>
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

        /// <summary>
        /// Works like remove_OnMessage, matching on the control delegate; removing the last helper
        /// of either kind releases the shared connection point.
        /// </summary>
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
        
        /// <summary>
        /// The cast throws InvalidCastException if the source is not an IConnectionPointContainer.
        /// No connection point is looked up until the first add.
        /// </summary>
        public _IFDFEvents_EventProvider(object source)
        {
            this.m_wkConnectionPointContainer = new WeakReference((IConnectionPointContainer) source, false);
        }
        
        public void Dispose()
        {
            // Invoking Object.Finalize through reflection dispatches virtually, so any finalizer
            // override on this instance's type runs here. SuppressFinalize then stops the runtime
            // from running it again.
            typeof(object).GetMethod("Finalize", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(this, null);
            GC.SuppressFinalize(this);
        }
    }
}
