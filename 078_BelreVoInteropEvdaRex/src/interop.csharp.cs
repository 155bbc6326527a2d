/*
 * Declares the managed view of a COM component: the dual interface IFDF, the message interface
 * IRT_Message with its creatable class, an events dispinterface with matching delegates, and the
 * log-level and error-code enums. Callers use IFDF to connect, issue requests, cancel them,
 * resolve field ids, and handle properties and logging. Data comes back as RT_Message objects,
 * which are read through the accessors of IRT_Message. Every call crosses into COM by vtable slot
 * or by DispId, so declaration order, DispIds and marshaling attributes must match the registered
 * type library exactly.
 */
using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
namespace BelreVo.Interop.EvdaRex
{
    /// <summary>
    /// Because the interface is dual, early-bound calls use vtable slots in declaration order,
    /// while late-bound calls use the DispIds. Reordering or removing a member shifts every later
    /// slot and sends calls to the wrong native method.
    /// </summary>
    [ComImport]
    [Guid("63B7DFB4-713B-41B1-AA62-90C2865E7C19")]
    [TypeLibType(TypeLibTypeFlags.FDual | TypeLibTypeFlags.FNonExtensible | TypeLibTypeFlags.FDispatchable)]
    public interface IFDF
    {
        /// <summary>
        /// The C# default for async_connect is compiled into each call site. Changing it here only
        /// affects callers after they are recompiled.
        /// </summary>
        [DispId(2)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        void connect([In] bool async_connect = false);
        
        [DispId(3)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        void disconnect([In] bool keep_registration = false);
        
        [DispId(4)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        bool is_connected();
        
        /// <summary>
        /// The int returned here has the same type as the tag taken by cancel and by
        /// _IFDFEvents.OnMessage. Strings marked BStr are converted to BSTRs for the call and
        /// released by the marshaler afterwards.
        /// </summary>
        [DispId(5)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        int request([In] [MarshalAs(UnmanagedType.BStr)] string service, [In] [MarshalAs(UnmanagedType.BStr)] string key, [In] [Optional] [DefaultParameterValue(false)] bool snapshot_only, [In] [Optional] [DefaultParameterValue("")] [MarshalAs(UnmanagedType.BStr)] string options, [Optional] [DefaultParameterValue(false)] out bool is_pending);
        
        /// <summary>
        /// Takes an int tag of the same kind that request returns.
        /// </summary>
        [DispId(6)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        void cancel([In] int tag);
        
        [DispId(7)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        void load_field_map([In] [MarshalAs(UnmanagedType.BStr)] string filename);
        
        /// <summary>
        /// Looks up a field by the same int fid that IRT_Message.get and exists take. The returned
        /// BSTR is converted to a managed string and freed by the marshaler.
        /// </summary>
        [DispId(8)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.BStr)]
        string get_field_name([In] int fid);
        
        [DispId(9)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        FieldType get_field_type([In] int fid);
        
        /// <summary>
        /// The append flag defaults to false when a C# caller omits it.
        /// </summary>
        [DispId(10)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        void load_properties([In] [MarshalAs(UnmanagedType.BStr)] string uri, [In] bool append = false);
        
        [DispId(11)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.BStr)]
        string get_property([In] [MarshalAs(UnmanagedType.BStr)] string name, [In] [MarshalAs(UnmanagedType.BStr)] string def_val = "");
        
        [DispId(12)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        void set_property([In] [MarshalAs(UnmanagedType.BStr)] string name, [In] [MarshalAs(UnmanagedType.BStr)] string value);
        
        [DispId(13)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        void log_open([In] [MarshalAs(UnmanagedType.BStr)] string file, [In] bool append = false);
        
        [DispId(14)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        void log_close();
        
        /// <summary>
        /// Takes a new level and returns an RT_LogLevel, so both values travel across COM as the
        /// enum's underlying int.
        /// </summary>
        [DispId(15)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        RT_LogLevel log_level([In] RT_LogLevel new_level);
        
        [DispId(16)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        void log([In] RT_LogLevel severity, [In] [MarshalAs(UnmanagedType.BStr)] string msg);
        
        /// <summary>
        /// The result is marshaled as a COM interface pointer and wrapped in a runtime-callable
        /// wrapper typed as RT_Message.
        /// </summary>
        [DispId(17)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.Interface)]
        RT_Message get_services();
        
        [DispId(18)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        void workstation_connect([In] [MarshalAs(UnmanagedType.BStr)] string user, [In] [MarshalAs(UnmanagedType.BStr)] string passwd = "", [In] bool async_connect = false);
    }
    /// <summary>
    /// Vtable order follows declaration order, so the methods (DispIds 11, 12, 14, 16) sit before
    /// the read-only properties. That layout must stay as declared, even though the DispIds of the
    /// two groups interleave.
    /// </summary>
    [ComImport]
    [Guid("1322AB23-E8E2-483C-9DB8-F6E8792AD7EC")]
    [TypeLibType(TypeLibTypeFlags.FDual | TypeLibTypeFlags.FNonExtensible | TypeLibTypeFlags.FDispatchable)]
    public interface IRT_Message
    {
        [DispId(11)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.BStr)]
        string get([In] int fid);
        
        /// <summary>
        /// Addresses a field by position instead of by id and reports that field's id through the
        /// out parameter. The property to pair it with is count.
        /// </summary>
        [DispId(12)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.BStr)]
        string get_by_idx([In] int idx, out int fid);
        
        [DispId(14)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        bool exists([In] int fid);
        
        [DispId(16)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.BStr)]
        string to_string();
        
        /// <summary>
        /// The state of the message: its key, whether it is the initial image or an update, and
        /// its error and stale flags.
        /// </summary>
        string key { [DispId(1)] [MethodImpl(MethodImplOptions.InternalCall)] [return: MarshalAs(UnmanagedType.BStr)] get; }
        string permissions { [DispId(2)] [MethodImpl(MethodImplOptions.InternalCall)] [return: MarshalAs(UnmanagedType.BStr)] get; }
        string stale_reason { [DispId(3)] [MethodImpl(MethodImplOptions.InternalCall)] [return: MarshalAs(UnmanagedType.BStr)] get; }
        string error_description { [DispId(4)] [MethodImpl(MethodImplOptions.InternalCall)] [return: MarshalAs(UnmanagedType.BStr)] get; }
        /// <summary>
        /// The native int is read as rt_errno. An unlisted native value still arrives, as an
        /// unnamed enum value.
        /// </summary>
        rt_errno errno { [DispId(5)] [MethodImpl(MethodImplOptions.InternalCall)] get; }
        bool initial { [DispId(6)] [MethodImpl(MethodImplOptions.InternalCall)] get; }
        bool update { [DispId(7)] [MethodImpl(MethodImplOptions.InternalCall)] get; }
        bool stale { [DispId(8)] [MethodImpl(MethodImplOptions.InternalCall)] get; }
        bool error { [DispId(9)] [MethodImpl(MethodImplOptions.InternalCall)] get; }
        bool closed { [DispId(10)] [MethodImpl(MethodImplOptions.InternalCall)] get; }
        bool complete { [DispId(13)] [MethodImpl(MethodImplOptions.InternalCall)] get; }
        int count { [DispId(15)] [MethodImpl(MethodImplOptions.InternalCall)] get; }
        bool empty { [DispId(17)] [MethodImpl(MethodImplOptions.InternalCall)] get; }
    }
    /// <summary>
    /// No values are given, so the members number upward from RT_LOG_ALL = 0 to RT_LOG_NONE = 6 in
    /// declared order. Inserting or reordering a member changes the ints that log and log_level
    /// send across COM.
    /// </summary>
    [Guid("5C3AA230-D697-4B54-ACF3-8778C5982014")]
    public enum RT_LogLevel
    {
        RT_LOG_ALL,
        RT_LOG_DEBUG,
        RT_LOG_INFO,
        RT_LOG_WARN,
        RT_LOG_ERROR,
        RT_LOG_PANIC,
        RT_LOG_NONE
    }
    /// <summary>
    /// As a ComImport class, creating it with new activates the COM class registered under this
    /// CLSID. Its extern members have no managed body, and each call forwards to the native object.
    /// </summary>
    [ClassInterface(ClassInterfaceType.None)]
    [ComImport]
    [Guid("CD75238E-D2FE-4B64-BE1E-E38102FBFF7D")]
    public class RT_MessageClass : IRT_Message, RT_Message
    {
        [DispId(11)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern string get([In] int fid);
        [DispId(12)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern string get_by_idx([In] int idx, out int fid);
        [DispId(14)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern bool exists([In] int fid);
        [DispId(16)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern string to_string();
        public virtual extern string key { [DispId(1)] [MethodImpl(MethodImplOptions.InternalCall)] [return: MarshalAs(UnmanagedType.BStr)] get; }
        public virtual extern string permissions { [DispId(2)] [MethodImpl(MethodImplOptions.InternalCall)] [return: MarshalAs(UnmanagedType.BStr)] get; }
        public virtual extern string stale_reason { [DispId(3)] [MethodImpl(MethodImplOptions.InternalCall)] [return: MarshalAs(UnmanagedType.BStr)] get; }
        public virtual extern string error_description { [DispId(4)] [MethodImpl(MethodImplOptions.InternalCall)] [return: MarshalAs(UnmanagedType.BStr)] get; }
        public virtual extern rt_errno errno { [DispId(5)] [MethodImpl(MethodImplOptions.InternalCall)] get; }
        public virtual extern bool initial { [DispId(6)] [MethodImpl(MethodImplOptions.InternalCall)] get; }
        public virtual extern bool update { [DispId(7)] [MethodImpl(MethodImplOptions.InternalCall)] get; }
        public virtual extern bool stale { [DispId(8)] [MethodImpl(MethodImplOptions.InternalCall)] get; }
        public virtual extern bool error { [DispId(9)] [MethodImpl(MethodImplOptions.InternalCall)] get; }
        public virtual extern bool closed { [DispId(10)] [MethodImpl(MethodImplOptions.InternalCall)] get; }
        public virtual extern bool complete { [DispId(13)] [MethodImpl(MethodImplOptions.InternalCall)] get; }
        public virtual extern int count { [DispId(15)] [MethodImpl(MethodImplOptions.InternalCall)] get; }
        public virtual extern bool empty { [DispId(17)] [MethodImpl(MethodImplOptions.InternalCall)] get; }
    }
    /// <summary>
    /// This dispinterface is IDispatch-only, so notifications arrive through Invoke keyed by
    /// DispId. OnMessage must stay at 1 and OnControl at 2 to match the source's events.
    /// </summary>
    [ComImport]
    [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    [TypeLibType(TypeLibTypeFlags.FDispatchable)]
    [Guid("EFCA4342-B329-4042-B5E9-8DA93D98AA80")]
    public interface _IFDFEvents
    {
        [DispId(1)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        void OnMessage([In] int tag, [In] [MarshalAs(UnmanagedType.Interface)] RT_Message msg);
        
        [DispId(2)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        void OnControl([In] bool is_connected, [In] [MarshalAs(UnmanagedType.Interface)] RT_Message msg);
    }
    /// <summary>
    /// Has the same parameter list as _IFDFEvents.OnControl, so a handler can receive the
    /// connection flag and message of that event.
    /// </summary>
    [ComVisible(false)]
    public delegate void _IFDFEvents_OnControlEventHandler([In] bool is_connected, [In] [MarshalAs(UnmanagedType.Interface)] RT_Message msg);
    /// <summary>
    /// Has the same parameter list as _IFDFEvents.OnMessage.
    /// </summary>
    [ComVisible(false)]
    public delegate void _IFDFEvents_OnMessageEventHandler([In] int tag, [In] [MarshalAs(UnmanagedType.Interface)] RT_Message msg);
    /// <summary>
    /// Zero means success, and every listed error is negative, from RT_E_START = -50 down to
    /// RT_E_END = -65. For example, RT_E_NO_CONN = -61 lies in that range, and a check of value
    /// &lt;= RT_E_START &amp;&amp; value &gt;= RT_E_END covers every listed code.
    /// </summary>
    [Guid("F1872620-A373-444B-BB46-F018EC478970")]
    public enum rt_errno
    {
        RT_NO_ERROR = 0,
        RT_E_START = -50,
        RT_E_UNKNOWN = -51,
        RT_E_NO_SERV = -52,
        RT_E_NOT_FOUND = -53,
        RT_E_RENAME = -54,
        RT_E_RESV1 = -55,
        RT_E_EXISTS = -56,
        RT_E_LIMIT = -57,
        RT_E_PROTOCOL = -58,
        RT_E_INVAL = -59,
        RT_E_RESOURCE = -60,
        RT_E_NO_CONN = -61,
        RT_E_VERSION = -62,
        RT_E_SHUTDOWN = -63,
        RT_E_ACCESS = -64,
        RT_E_END = -65
    }
}
