/*
 * Declares the .NET view of a COM control that keeps named objects with attributes and
 * parent-child links, together with the integer codes its calls take. Because both interfaces are
 * dispatch-only, each call and each event is matched by its DispId, not by its name or position.
 * Strings cross as BSTR and object arguments as VARIANT. _DWelleDor carries calls into the
 * control, _DWelleDorEvents describes what the control raises, and the delegates give those events
 * .NET handler shapes. Enum members are listed alphabetically rather than by value, so only the
 * written number reaches the control, and any new member needs an explicit value.
 */
namespace BelreVo.Interop.WelleDor
{
    using System;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;
    using System.Security.Permissions;

    /// <summary>
    /// Dispatch-only and hidden in the type library, so every member is reached through late-bound
    /// IDispatch::Invoke with its DispId. The sbyte results are whatever status byte the control
    /// returns; this interface gives them no meaning.
    /// </summary>
    [ComImport, InterfaceType(ComInterfaceType.InterfaceIsIDispatch), TypeLibType(TypeLibTypeFlags.FHidden | TypeLibTypeFlags.FDispatchable), Guid("12759363-C6B8-11D2-9763-0080C7ED10DA")]
    public interface _DWelleDor
    {
        [DispId(1), MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        void ClearAll();
        /// <summary>
        /// DispId -550 is the standard OLE DISPID_REFRESH, so a container's stock Refresh call
        /// lands on this member.
        /// </summary>
        [DispId(-550), MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        void Refresh();
        /// <summary>
        /// Name and Label cross as BSTR, and a null string is sent as a null BSTR. Data crosses as
        /// a VARIANT, so the .NET type of the boxed value decides the VARIANT type the control
        /// receives.
        /// </summary>
        [DispId(2), MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        sbyte AddObject([MarshalAs(UnmanagedType.BStr)] string Name, [ComAliasName("BelreVo.Interop.WelleDor.ObjectType")] BelreVo.Interop.WelleDor.ObjectType ObType, [ComAliasName("BelreVo.Interop.WelleDor.AddFlags")] BelreVo.Interop.WelleDor.AddFlags Flags, [MarshalAs(UnmanagedType.BStr)] string Label, [MarshalAs(UnmanagedType.Struct)] object Data);
        [DispId(3), MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        sbyte DeleteObject([MarshalAs(UnmanagedType.BStr)] string Name, [ComAliasName("BelreVo.Interop.WelleDor.DeleteFlags")] BelreVo.Interop.WelleDor.DeleteFlags Flags);
        /// <summary>
        /// Because Value is a VARIANT, an int arrives as VT_I4, a double as VT_R8 and a string as
        /// VT_BSTR. Callers therefore choose the VARIANT type through the .NET value they box.
        /// </summary>
        [DispId(4), MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        sbyte SetAttribute([MarshalAs(UnmanagedType.BStr)] string Object, [ComAliasName("BelreVo.Interop.WelleDor.SetFlags")] BelreVo.Interop.WelleDor.SetFlags Flags, [MarshalAs(UnmanagedType.BStr)] string Attribute, [MarshalAs(UnmanagedType.Struct)] object Value);
        /// <summary>
        /// Parent is a BSTR but Child is a VARIANT, so the child argument may carry any type the
        /// marshaller can convert.
        /// </summary>
        [DispId(5), MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        sbyte SetChild([MarshalAs(UnmanagedType.BStr)] string Parent, [MarshalAs(UnmanagedType.Struct)] object Child, [ComAliasName("BelreVo.Interop.WelleDor.ChildFlags")] BelreVo.Interop.WelleDor.ChildFlags Flags);
        [DispId(6), MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        sbyte ClearObject([MarshalAs(UnmanagedType.BStr)] string Name, [ComAliasName("BelreVo.Interop.WelleDor.ClearFlags")] BelreVo.Interop.WelleDor.ClearFlags Flags);
        /// <summary>
        /// The VARIANT result is unwrapped into a .NET object, so callers must cast or convert it.
        /// A VT_EMPTY result arrives as null.
        /// </summary>
        [DispId(7), MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.Struct)]
        object GetAttribute([MarshalAs(UnmanagedType.BStr)] string Object, [ComAliasName("BelreVo.Interop.WelleDor.GetFlags")] BelreVo.Interop.WelleDor.GetFlags Flags, [MarshalAs(UnmanagedType.BStr)] string Attribute);
        /// <summary>
        /// Args is a single VARIANT. To pass several values, box an object array, which crosses as
        /// a SAFEARRAY of VARIANTs.
        /// </summary>
        [DispId(8), MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.Struct)]
        object ObjectAction([MarshalAs(UnmanagedType.BStr)] string Object, [ComAliasName("BelreVo.Interop.WelleDor.ActionFlags")] BelreVo.Interop.WelleDor.ActionFlags Flags, [MarshalAs(UnmanagedType.BStr)] string Action, [MarshalAs(UnmanagedType.Struct)] object Args);
        /// <summary>
        /// Takes the same argument shape as SetChild at DispId 5.
        /// </summary>
        [DispId(9), MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        sbyte UnsetChild([MarshalAs(UnmanagedType.BStr)] string Parent, [MarshalAs(UnmanagedType.Struct)] object Child, [ComAliasName("BelreVo.Interop.WelleDor.ChildFlags")] BelreVo.Interop.WelleDor.ChildFlags Flags);
        /// <summary>
        /// Same as SetChild apart from a Name BSTR placed between Parent and Child.
        /// </summary>
        [DispId(10), MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        sbyte SetNamedChild([MarshalAs(UnmanagedType.BStr)] string Parent, [MarshalAs(UnmanagedType.BStr)] string Name, [MarshalAs(UnmanagedType.Struct)] object Child, [ComAliasName("BelreVo.Interop.WelleDor.ChildFlags")] BelreVo.Interop.WelleDor.ChildFlags Flags);
        /// <summary>
        /// The getter and the setter share DispId 11 and are told apart by the property-get and
        /// property-put flags passed to Invoke.
        /// </summary>
        [DispId(11)]
        string Source { [return: MarshalAs(UnmanagedType.BStr)] get; [param: MarshalAs(UnmanagedType.BStr)] set; }
        [DispId(12), MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        sbyte UnsetNamedChild([MarshalAs(UnmanagedType.BStr)] string Parent, [MarshalAs(UnmanagedType.BStr)] string Name, [MarshalAs(UnmanagedType.Struct)] object Child, [ComAliasName("BelreVo.Interop.WelleDor.ChildFlags")] BelreVo.Interop.WelleDor.ChildFlags Flags);
        /// <summary>
        /// Index is a 32-bit int sent as VT_I4 and placed between Flags and Attribute. Apart from
        /// it, the arguments match SetAttribute.
        /// </summary>
        [DispId(13), MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        sbyte SetSubAttribute([MarshalAs(UnmanagedType.BStr)] string Object, [ComAliasName("BelreVo.Interop.WelleDor.SetFlags")] BelreVo.Interop.WelleDor.SetFlags Flags, int Index, [MarshalAs(UnmanagedType.BStr)] string Attribute, [MarshalAs(UnmanagedType.Struct)] object Value);
        /// <summary>
        /// Mirrors GetAttribute with an added Index, and its result is unwrapped the same way.
        /// </summary>
        [DispId(14), MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.Struct)]
        object GetSubAttribute([MarshalAs(UnmanagedType.BStr)] string Object, [ComAliasName("BelreVo.Interop.WelleDor.GetFlags")] BelreVo.Interop.WelleDor.GetFlags Flags, int Index, [MarshalAs(UnmanagedType.BStr)] string Attribute);
        /// <summary>
        /// DispId -552 is the standard OLE DISPID_ABOUTBOX.
        /// </summary>
        [DispId(-552), MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        void AboutBox();
    }

    /// <summary>
    /// A sink for this interface receives each event as an Invoke call carrying the DispId.
    /// ChartEvent at DispId 1 names its own kind, while the other members use the stock OLE DispIds
    /// for click, double-click, key and mouse events.
    /// </summary>
    [ComImport, InterfaceType(ComInterfaceType.InterfaceIsIDispatch), Guid("12759364-C6B8-11D2-9763-0080C7ED10DA"), TypeLibType(TypeLibTypeFlags.FDispatchable)]
    public interface _DWelleDorEvents
    {
        /// <summary>
        /// One event carries many kinds: EventName tells them apart, x and y give a position, and
        /// Data is a VARIANT that may hold any type.
        /// </summary>
        [DispId(1), MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        void ChartEvent([MarshalAs(UnmanagedType.BStr)] string EventName, int x, int y, [MarshalAs(UnmanagedType.Struct)] object Data);
        [DispId(-600), MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        void Click();
        [DispId(-601), MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        void DblClick();
        /// <summary>
        /// KeyCode is passed by reference, so a handler that changes it hands the new value back to
        /// the control. Shift is passed by value.
        /// </summary>
        [DispId(-602), MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        void KeyDown(ref short KeyCode, short Shift);
        /// <summary>
        /// KeyAscii is passed by reference, so a handler can replace the character before the call
        /// returns.
        /// </summary>
        [DispId(-603), MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        void KeyPress(ref short KeyAscii);
        [DispId(-604), MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        void KeyUp(ref short KeyCode, short Shift);
        /// <summary>
        /// x and y carry the stdole pixel-position aliases and cross as 32-bit ints, while Button
        /// and Shift are 16-bit.
        /// </summary>
        [DispId(-605), MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        void MouseDown(short Button, short Shift, [ComAliasName("stdole.OLE_XPOS_PIXELS")] int x, [ComAliasName("stdole.OLE_YPOS_PIXELS")] int y);
        [DispId(-607), MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        void MouseUp(short Button, short Shift, [ComAliasName("stdole.OLE_XPOS_PIXELS")] int x, [ComAliasName("stdole.OLE_YPOS_PIXELS")] int y);
    }

    /// <summary>
    /// Marked invisible to COM because it exists only on the .NET side. Its parameter list matches
    /// ChartEvent, so a handler with this shape can take the event's arguments unchanged.
    /// </summary>
    [ComVisible(false)]
    public delegate void _DWelleDorEvents_ChartEventEventHandler([MarshalAs(UnmanagedType.BStr)] string EventName, int x, int y, [MarshalAs(UnmanagedType.Struct)] object Data);

    [ComVisible(false)]
    public delegate void _DWelleDorEvents_ClickEventHandler();

    [ComVisible(false)]
    public delegate void _DWelleDorEvents_DblClickEventHandler();

    /// <summary>
    /// Keeps the ref on KeyCode so a .NET handler can still pass a changed key back through the
    /// event.
    /// </summary>
    [ComVisible(false)]
    public delegate void _DWelleDorEvents_KeyDownEventHandler(ref short KeyCode, short Shift);

    [ComVisible(false)]
    public delegate void _DWelleDorEvents_KeyPressEventHandler(ref short KeyAscii);

    [ComVisible(false)]
    public delegate void _DWelleDorEvents_KeyUpEventHandler(ref short KeyCode, short Shift);

    [ComVisible(false)]
    public delegate void _DWelleDorEvents_MouseDownEventHandler(short Button, short Shift, [ComAliasName("stdole.OLE_XPOS_PIXELS")] int x, [ComAliasName("stdole.OLE_YPOS_PIXELS")] int y);

    [ComVisible(false)]
    public delegate void _DWelleDorEvents_MouseUpEventHandler(short Button, short Shift, [ComAliasName("stdole.OLE_XPOS_PIXELS")] int x, [ComAliasName("stdole.OLE_YPOS_PIXELS")] int y);

    /// <summary>
    /// Values start at 1 with no zero member, so an unset field of this type holds 0, which names
    /// no mode.
    /// </summary>
    public enum __MIDL___MIDL_itf_WelleDor_0000_0000_0001
    {
        FC_BLACKANDWHITE = 2,
        FC_COLOR = 1,
        FC_GRAYSCALE = 3
    }

    /// <summary>
    /// FC_NULL is -1 and FC_FETCH is 0, so both sit outside the 1 to 16 run of the other codes.
    /// Note that 0x10 is 16, for FC_AXIS_STYLE.
    /// </summary>
    public enum __MIDL___MIDL_itf_WelleDor_0000_0000_0002
    {
        FC_ANNOTATION = 9,
        FC_AXIS = 15,
        FC_AXIS_STYLE = 0x10,
        FC_DATA = 1,
        FC_DATA_STYLE = 10,
        FC_FETCH = 0,
        FC_HEADING = 14,
        FC_LAYER = 3,
        FC_LAYER_STYLE = 12,
        FC_LEGEND = 8,
        FC_NULL = -1,
        FC_PLOT = 4,
        FC_PLOT_STYLE = 13,
        FC_ROOT = 7,
        FC_SCALE = 5,
        FC_SERIES = 2,
        FC_SERIES_STYLE = 11,
        FC_TEXT = 6
    }

    /// <summary>
    /// These are sequential codes, not bits. Combining them with | gives another member:
    /// ADD_INT_DATA | ADD_FLOAT_DATA is 1 | 2 = 3, which is ADD_DATE_DATA.
    /// </summary>
    public enum __MIDL___MIDL_itf_WelleDor_0000_0000_0003
    {
        ADD_BYTE_DATA = 6,
        ADD_DATE_DATA = 3,
        ADD_DATETIME_DATA = 8,
        ADD_FLOAT_DATA = 2,
        ADD_INT_DATA = 1,
        ADD_INTRADAY_DATA = 10,
        ADD_KML_DATA = 9,
        ADD_NO_FLAGS = 0,
        ADD_SINGLE_DATA = 5,
        ADD_STRING_DATA = 4,
        ADD_TIME_DATA = 7
    }

    /// <summary>
    /// Only two values, 0 and 1.
    /// </summary>
    public enum __MIDL___MIDL_itf_WelleDor_0000_0000_0004
    {
        DELETE_NO_FLAGS = 0,
        DELETE_WITH_CHILD_FLAG = 1
    }

    /// <summary>
    /// Zero is the only named value.
    /// </summary>
    public enum __MIDL___MIDL_itf_WelleDor_0000_0000_0005
    {
        CLEAR_NO_FLAGS = 0
    }

    /// <summary>
    /// Sequential codes from 0 to 11, not distinct bits, so pass one member rather than a
    /// combination. For example, SET_APP_FLAGS | SET_RESET_FLAG is 1 | 2 = 3, which already means
    /// SET_BATCH_FLAG.
    /// </summary>
    public enum __MIDL___MIDL_itf_WelleDor_0000_0000_0006
    {
        SET_APP_FLAGS = 1,
        SET_APPBATCH_FLAG = 4,
        SET_BATCH_FLAG = 3,
        SET_CLEAR_PROPERTIES_FLAG = 11,
        SET_NO_FLAGS = 0,
        SET_PROP_BATCH_FLAG = 9,
        SET_PROPERTY_FLAG = 8,
        SET_REMOVE_PROP_FLAG = 10,
        SET_RESET_FLAG = 2,
        SET_RESET_ROOT_FLAG = 7,
        SET_ROOT_BATCH_FLAG = 6,
        SET_ROOT_FLAG = 5
    }

    /// <summary>
    /// Zero is the only named value.
    /// </summary>
    public enum __MIDL___MIDL_itf_WelleDor_0000_0000_0007
    {
        CHILD_NO_FLAGS = 0
    }

    /// <summary>
    /// Also sequential codes rather than bits: GET_DEFAULT_FLAG | GET_IF_ROOT_FLAG is 1 | 4 = 5,
    /// which equals GET_PROPERTY_FLAG.
    /// </summary>
    public enum __MIDL___MIDL_itf_WelleDor_0000_0000_0008
    {
        GET_DEFAULT_FLAG = 1,
        GET_IF_DEFAULT_FLAG = 2,
        GET_IF_ROOT_FLAG = 4,
        GET_NO_FLAGS = 0,
        GET_PROPERTY_FLAG = 5,
        GET_ROOT_FLAG = 3
    }

    /// <summary>
    /// Zero is the only named value.
    /// </summary>
    public enum __MIDL___MIDL_itf_WelleDor_0000_0000_0009
    {
        ACTION_NO_FLAGS = 0
    }

    /// <summary>
    /// Each member other than NONE and ALL is a single bit, so members can be combined. For
    /// example, FC_DATA_X | FC_DATA_Y = 2 | 4 = 6. FC_DATA_ALL, 0xffff, covers every listed bit up
    /// to FC_DATA_Y4 at 0x200, and further unnamed bits as well.
    /// </summary>
    public enum __MIDL___MIDL_itf_WelleDor_0000_0000_0010
    {
        FC_DATA_ALL = 0xffff,
        FC_DATA_COLOR = 0x10,
        FC_DATA_HIT = 0x40,
        FC_DATA_NONE = 0,
        FC_DATA_SIZE = 0x20,
        FC_DATA_VALUE = 1,
        FC_DATA_X = 2,
        FC_DATA_Y = 4,
        FC_DATA_Y2 = 0x80,
        FC_DATA_Y3 = 0x100,
        FC_DATA_Y4 = 0x200,
        FC_DATA_Z = 8
    }

    /// <summary>
    /// The numbers match the Windows GDI pen styles, from PS_SOLID 0 through PS_INSIDEFRAME 6.
    /// </summary>
    public enum __MIDL___MIDL_itf_WelleDor_0000_0000_0011
    {
        FC_PEN_DASH = 1,
        FC_PEN_DASHDOT = 3,
        FC_PEN_DASHDOTDOT = 4,
        FC_PEN_DOT = 2,
        FC_PEN_INSIDE = 6,
        FC_PEN_NULL = 5,
        FC_PEN_SOLID = 0
    }

    /// <summary>
    /// The numbers match the GDI hatch styles, from HS_HORIZONTAL 0 through HS_DIAGCROSS 5.
    /// </summary>
    public enum __MIDL___MIDL_itf_WelleDor_0000_0000_0012
    {
        FC_HATCH_BDIAGONAL = 3,
        FC_HATCH_CROSS = 4,
        FC_HATCH_DIAGCROSS = 5,
        FC_HATCH_FDIAGONAL = 2,
        FC_HATCH_HORIZONTAL = 0,
        FC_HATCH_VERTICAL = 1
    }

    /// <summary>
    /// Values mix decimal and hex. FC_MARKER_TEXT is 20 and FC_MARKER_BREAK is 0x15, which is 21.
    /// FC_MARKER_NONE is -1, outside the 0 to 25 run.
    /// </summary>
    public enum __MIDL___MIDL_itf_WelleDor_0000_0000_0013
    {
        FC_MARKER_ARROW_DOWN = 14,
        FC_MARKER_ARROW_LEFT = 15,
        FC_MARKER_ARROW_RIGHT = 0x10,
        FC_MARKER_ARROW_UP = 13,
        FC_MARKER_BAR = 6,
        FC_MARKER_BREAK = 0x15,
        FC_MARKER_CIRCLE = 1,
        FC_MARKER_CROSS = 5,
        FC_MARKER_DASH = 7,
        FC_MARKER_DELTA = 4,
        FC_MARKER_DIAMOND = 0,
        FC_MARKER_DOT = 10,
        FC_MARKER_GUIDANCE_SHIELD = 0x18,
        FC_MARKER_LAST_VALUE = 0x19,
        FC_MARKER_LIGHTNING = 0x16,
        FC_MARKER_LIGHTNING2 = 0x17,
        FC_MARKER_MINUS = 9,
        FC_MARKER_NONE = -1,
        FC_MARKER_PLUS = 8,
        FC_MARKER_SHIELD1 = 0x11,
        FC_MARKER_SHIELD2 = 0x12,
        FC_MARKER_SHIELD3 = 0x13,
        FC_MARKER_SQUARE = 2,
        FC_MARKER_T = 11,
        FC_MARKER_TEXT = 20,
        FC_MARKER_TRIANGLE = 3,
        FC_MARKER_X = 12
    }

    /// <summary>
    /// The first four values match GDI brush styles BS_SOLID 0, BS_NULL 1, BS_HATCHED 2 and
    /// BS_PATTERN 3.
    /// </summary>
    public enum __MIDL___MIDL_itf_WelleDor_0000_0000_0014
    {
        FC_BRUSH_HATCHED = 2,
        FC_BRUSH_NULL = 1,
        FC_BRUSH_PATTERN = 3,
        FC_BRUSH_SOLID = 0,
        FC_BRUSH_STEPPED = 4
    }

    /// <summary>
    /// Same numbers as the GDI font weights FW_THIN, FW_NORMAL, FW_MEDIUM, FW_BOLD and FW_HEAVY.
    /// </summary>
    public enum __MIDL___MIDL_itf_WelleDor_0000_0000_0015
    {
        FC_WEIGHT_BOLD = 700,
        FC_WEIGHT_HEAVY = 900,
        FC_WEIGHT_MEDIUM = 500,
        FC_WEIGHT_NORMAL = 400,
        FC_WEIGHT_THIN = 100
    }

    /// <summary>
    /// Values mix decimal and hex: FC_DRAW_PIE is 0x13, which is 19, next to FC_DRAW_CSPLINE at 20.
    /// The largest value is 0x3b, which is 59. FC_DRAW_NONE is -1.
    /// </summary>
    public enum __MIDL___MIDL_itf_WelleDor_0000_0000_0016
    {
        FC_DRAW_3DBARS = 11,
        FC_DRAW_3DCOLUMNS = 5,
        FC_DRAW_3DPIE = 0x24,
        FC_DRAW_AREA = 9,
        FC_DRAW_AREARANGE = 0x19,
        FC_DRAW_ARROW = 0x38,
        FC_DRAW_AREASTEP = 0x12,
        FC_DRAW_BARS = 12,
        FC_DRAW_BUBBLE = 0x1f,
        FC_DRAW_CANDLE = 0x17,
        FC_DRAW_COLUMNS = 6,
        FC_DRAW_CSPLINE = 20,
        FC_DRAW_ELLIPSE = 0x37,
        FC_DRAW_ERROR = 26,
        FC_DRAW_FIBARC = 0x2b,
        FC_DRAW_FIBFAN = 0x2c,
        FC_DRAW_FIBPROJECTION = 0x39,
        FC_DRAW_FIBRETRACEMENTS = 0x2a,
        FC_DRAW_FIBTIMEZONES = 0x2d,
        FC_DRAW_GANNFAN = 0x2e,
        FC_DRAW_GROWTH = 0x22,
        FC_DRAW_GROWTH_SEG = 0x23,
        FC_DRAW_HEIKIN_ASHI = 0x34,
        FC_DRAW_HLC = 2,
        FC_DRAW_HLCROSS = 0x25,
        FC_DRAW_HORIZONTAL = 0x11,
        FC_DRAW_HORZRECT = 0x1d,
        FC_DRAW_JUMP = 15,
        FC_DRAW_KMLMAP = 0x29,
        FC_DRAW_LINE = 0,
        FC_DRAW_LINES = 0x20,
        FC_DRAW_MARKER = 3,
        FC_DRAW_NONE = -1,
        FC_DRAW_OHLC = 0x16,
        FC_DRAW_PIE = 0x13,
        FC_DRAW_POINTFIGURE = 40,
        FC_DRAW_POLYGON = 30,
        FC_DRAW_PRICE_CHANGE = 0x36,
        FC_DRAW_PTSLOPE = 0x21,
        FC_DRAW_QUADRANTLINES = 0x2f,
        FC_DRAW_RADAR = 0x27,
        FC_DRAW_RAFFREGRESSION = 0x30,
        FC_DRAW_RANGEBAR = 4,
        FC_DRAW_RECT = 0x1b,
        FC_DRAW_REGRESSION = 0x15,
        FC_DRAW_RELATIVE_AREA = 0x3a,
        FC_DRAW_SPEED_RESISTANCE_LEVELS = 50,
        FC_DRAW_STEP = 14,
        FC_DRAW_STEPRANGE = 0x18,
        FC_DRAW_THIN = 7,
        FC_DRAW_THINBARS = 13,
        FC_DRAW_TIRONELEVELS = 0x31,
        FC_DRAW_TRENDLINE = 0x35,
        FC_DRAW_TRENDLINE_CHANNEL = 0x3b,
        FC_DRAW_TREEMAP = 0x26,
        FC_DRAW_VERTICAL = 0x10,
        FC_DRAW_VERTRECT = 0x1c,
        FC_DRAW_ZIGZAG = 0x33
    }

    /// <summary>
    /// Sequential codes from 0 to 4. FC_AXIS_HIDDEN is 4 and is not a bit meant to be added to the
    /// others.
    /// </summary>
    public enum __MIDL___MIDL_itf_WelleDor_0000_0000_0017
    {
        FC_AXIS_ALTERNATE = 1,
        FC_AXIS_BOTH = 2,
        FC_AXIS_HIDDEN = 4,
        FC_AXIS_MIDDLE = 3,
        FC_AXIS_NORMAL = 0
    }

    /// <summary>
    /// Two values, 0 and 1.
    /// </summary>
    public enum __MIDL___MIDL_itf_WelleDor_0000_0000_0018
    {
        FC_AXIS_PRIMARY = 0,
        FC_AXIS_SECONDARY = 1
    }

    public enum __MIDL___MIDL_itf_WelleDor_0000_0000_0019
    {
        FC_SLIDERMODE_FIELD = 1,
        FC_SLIDERMODE_SERIES = 0
    }

    public enum __MIDL___MIDL_itf_WelleDor_0000_0000_0020
    {
        FC_SLIDERANCHOR_RELATIVE = 0,
        FC_SLIDERANCHOR_WORLD = 1
    }

    /// <summary>
    /// PICK, DRAG and DROP are the bits 1, 2 and 4, so PICK | DROP gives 5. ALL, 0xffff, sets every
    /// bit.
    /// </summary>
    public enum __MIDL___MIDL_itf_WelleDor_0000_0000_0021
    {
        FC_SLIDEREVENT_ALL = 0xffff,
        FC_SLIDEREVENT_DRAG = 2,
        FC_SLIDEREVENT_DROP = 4,
        FC_SLIDEREVENT_NONE = 0,
        FC_SLIDEREVENT_PICK = 1
    }

    /// <summary>
    /// Uses the same bit layout as the slider masks: 1, 2 and 4, with ALL at 0xffff.
    /// </summary>
    public enum __MIDL___MIDL_itf_WelleDor_0000_0000_0022
    {
        FC_REFERENCELINEEVENT_ALL = 0xffff,
        FC_REFERENCELINEEVENT_DRAG = 2,
        FC_REFERENCELINEEVENT_DROP = 4,
        FC_REFERENCELINEEVENT_NONE = 0,
        FC_REFERENCELINEEVENT_PICK = 1
    }

    /// <summary>
    /// Adds ROTATE at bit 8 to the same PICK, DRAG and DROP bits.
    /// </summary>
    public enum __MIDL___MIDL_itf_WelleDor_0000_0000_0023
    {
        FC_SERIESEVENT_ALL = 0xffff,
        FC_SERIESEVENT_DRAG = 2,
        FC_SERIESEVENT_DROP = 4,
        FC_SERIESEVENT_NONE = 0,
        FC_SERIESEVENT_PICK = 1,
        FC_SERIESEVENT_ROTATE = 8
    }

    /// <summary>
    /// The bit order here differs from the other masks: DROP is 2, not 4, and TEXTCHANGED takes 4.
    /// </summary>
    public enum __MIDL___MIDL_itf_WelleDor_0000_0000_0024
    {
        FC_ANNOTATIONEVENT_ALL = 0xffff,
        FC_ANNOTATIONEVENT_DROP = 2,
        FC_ANNOTATIONEVENT_NONE = 0,
        FC_ANNOTATIONEVENT_PICK = 1,
        FC_ANNOTATIONEVENT_TEXTCHANGED = 4
    }

    public enum __MIDL___MIDL_itf_WelleDor_0000_0000_0025
    {
        FC_TICKMODE_ADJUSTED_HIGHLOW = 2,
        FC_TICKMODE_DEFAULT = 0,
        FC_TICKMODE_HIGHLOW = 1
    }

    public enum __MIDL___MIDL_itf_WelleDor_0000_0000_0026
    {
        FC_PLOTEVENT_NONE = 0,
        FC_PLOTEVENT_TITLECHANGED = 1
    }

    public enum __MIDL___MIDL_itf_WelleDor_0000_0000_0027
    {
        FC_CHARTEVENT_NONE = 0,
        FC_CHARTEVENT_TITLECHANGED = 1
    }

    /// <summary>
    /// -1 is the default sentinel. RIGHT is 1 here while TOP is 1 in the vertical enum below, and
    /// CENTER is 2 in both.
    /// </summary>
    public enum __MIDL___MIDL_itf_WelleDor_0000_0000_0028
    {
        FC_POSITION_CENTER = 2,
        FC_POSITION_DEFAULT = -1,
        FC_POSITION_LEFT = 0,
        FC_POSITION_RIGHT = 1
    }

    /// <summary>
    /// BOTTOM is 0 and TOP is 1, the reverse of a top-first order. -1 marks the default.
    /// </summary>
    public enum __MIDL___MIDL_itf_WelleDor_0000_0000_0029
    {
        FC_VPOSITION_BOTTOM = 0,
        FC_VPOSITION_CENTER = 2,
        FC_VPOSITION_DEFAULT = -1,
        FC_VPOSITION_TOP = 1
    }

    public enum __MIDL___MIDL_itf_WelleDor_0000_0000_0030
    {
        /// <summary>
        /// FC_PLACEMENT_POINT takes 0, so it is the value an unset field holds.
        /// </summary>
        FC_PLACEMENT_INSIDE = 1,
        FC_PLACEMENT_MIDDLE = 3,
        FC_PLACEMENT_OUTSIDE = 2,
        FC_PLACEMENT_PLOT_EDGE = 4,
        FC_PLACEMENT_POINT = 0
    }

    /// <summary>
    /// FC_TICKS_INSIDE takes 0, so it is the value an unset field holds.
    /// </summary>
    public enum __MIDL___MIDL_itf_WelleDor_0000_0000_0031
    {
        FC_TICKS_CROSS = 2,
        FC_TICKS_INSIDE = 0,
        FC_TICKS_OUTSIDE = 1
    }

    public enum __MIDL___MIDL_itf_WelleDor_0000_0000_0032
    {
        FC_DIRECTION_COLUMN = 0,
        FC_DIRECTION_ROW = 1
    }

    /// <summary>
    /// Sequential codes from 0 to 6, with FC_CM_BW at 0.
    /// </summary>
    public enum __MIDL___MIDL_itf_WelleDor_0000_0000_0033
    {
        FC_CM_AUTOLIGHTEN = 6,
        FC_CM_BW = 0,
        FC_CM_CONTRAST = 3,
        FC_CM_CUSTOM = 4,
        FC_CM_FAST = 2,
        FC_CM_GRADIENT = 5,
        FC_CM_RAINBOW = 1
    }

    public enum __MIDL___MIDL_itf_WelleDor_0000_0000_0034
    {
        /// <summary>
        /// Only two values: OPEN is 0 and CLOSED is 1.
        /// </summary>
        FC_PG_CLOSED = 1,
        FC_PG_OPEN = 0
    }

    public enum __MIDL___MIDL_itf_WelleDor_0000_0000_0035
    {
        /// <summary>
        /// FC_END_BOTH is 3, which equals FC_END_TO | FC_END_FROM, or 1 | 2.
        /// </summary>
        FC_END_BOTH = 3,
        FC_END_FROM = 2,
        FC_END_NONE = 0,
        FC_END_TO = 1
    }

    public enum __MIDL___MIDL_itf_WelleDor_0000_0000_0036
    {
        FC_VALUE_CENTER = 3,
        FC_VALUE_MAX = 2,
        FC_VALUE_MIN = 1,
        FC_VALUE_NORMAL = 0
    }

    /// <summary>
    /// Three levels from 0 to 2.
    /// </summary>
    public enum __MIDL___MIDL_itf_WelleDor_0000_0000_0037
    {
        FC_GRAD_FULL = 2,
        FC_GRAD_HALF = 1,
        FC_GRAD_NONE = 0
    }

    /// <summary>
    /// Shares the 0 to 2 range with the enum above under different names, and adds the values 3 and
    /// 4.
    /// </summary>
    public enum __MIDL___MIDL_itf_WelleDor_0000_0000_0038
    {
        GRADIENT_FULL_IO = 2,
        GRADIENT_FULL_OI = 3,
        GRADIENT_HALF = 1,
        GRADIENT_NONE = 0,
        GRADIENT_RADIAL = 4
    }
}
