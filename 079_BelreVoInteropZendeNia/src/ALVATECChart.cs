/*
 * Binds managed code to a COM chart control through several views of one object: a dispatch
 * interface whose calls go through IDispatch.Invoke by DispId, two dual interfaces whose calls go
 * by vtable slot and return int, and an event source interface through which the control calls
 * back. The coclass interface joins the dispatch view with the managed event view and names
 * ALVATECChartClass as its coclass, so C# code can write new ALVATECChart() and get that class.
 * Events flow the other way: the control invokes the source interface, and each event delegate
 * keeps that source method's parameters. No member here has a managed body; the runtime turns each
 * call into a COM call, so attributes, DispIds and declaration order make up the whole contract.
 */
namespace BelreVo.Interop.ZendeNia {
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;

    /// <summary>
    /// Dispatch interface of the chart control, with the DispIds of ALVATECChartClass.
    /// </summary>
    [ComImport, InterfaceType(ComInterfaceType.InterfaceIsIDispatch), TypeLibType(TypeLibTypeFlags.FHidden | TypeLibTypeFlags.FDispatchable), Guid("D46AC8A5-9EE2-46FC-B9AE-20E9CCF1E510")]
    public interface _DFDSChart {
        /// <summary>
        /// InternalCall with the Runtime code type gives every member below no managed body; the
        /// runtime routes the call to the COM object, here as IDispatch.Invoke with DispId 1.
        /// Changing a DispId makes the control run a different member or reject the call, whatever
        /// the C# name says.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1)]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        [System.Runtime.InteropServices.PreserveSigAttribute()]
        void ClearAll();

        /// <summary>
        /// DispId -550 is the standard OLE DISPID_REFRESH, so this call reaches the control's stock
        /// refresh member instead of one of its own positively numbered methods.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(-550)]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        [System.Runtime.InteropServices.PreserveSigAttribute()]
        void Refresh();

        /// <summary>
        /// Invoke receives the arguments in declared order, so Name, ObType, Flags, Label and Data
        /// must keep this order. Strings travel as BSTRs, and the enums pass as their integer
        /// values, because ComAliasName only records the type-library alias and does not change
        /// marshaling. Data is a VARIANT: a managed int becomes VT_I4, a string VT_BSTR, an array a
        /// SAFEARRAY and null VT_EMPTY. The result arrives as sbyte here, while IFDSChart.AddObject
        /// returns int.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(2)]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        [System.Runtime.InteropServices.PreserveSigAttribute()]
        sbyte AddObject([System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string Name, [System.Runtime.InteropServices.ComAliasNameAttribute("BelreVo.Interop.ZendeNia.ObjectType")] ObjectType ObType, [System.Runtime.InteropServices.ComAliasNameAttribute("BelreVo.Interop.ZendeNia.AddFlags")] AddFlags Flags, [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string Label, [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Struct)] object Data);

        /// <summary>
        /// Sends only the name string and the flag value. The reply is typed sbyte on this view, so
        /// a caller comparing it with the int from IFDSChart.DeleteObject has to widen it first.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(3)]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        [System.Runtime.InteropServices.PreserveSigAttribute()]
        sbyte DeleteObject([System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string Name, [System.Runtime.InteropServices.ComAliasNameAttribute("BelreVo.Interop.ZendeNia.DeleteFlags")] DeleteFlags Flags);

        /// <summary>
        /// Object and Attribute go as BSTRs, while Value is a VARIANT whose type follows the
        /// runtime type of the managed value. Passing 5 sends VT_I4 and passing 5.0 sends VT_R8, so
        /// the control receives two different VARIANT types for what looks like the same number.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(4)]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        [System.Runtime.InteropServices.PreserveSigAttribute()]
        sbyte SetAttribute([System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string Object, [System.Runtime.InteropServices.ComAliasNameAttribute("BelreVo.Interop.ZendeNia.SetFlags")] SetFlags Flags, [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string Attribute, [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Struct)] object Value);

        /// <summary>
        /// Child is a VARIANT rather than a BSTR, so the managed type chosen by the caller decides
        /// the VARIANT type. Flags comes last here, unlike SetAttribute, where the flags follow the
        /// object name.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(5)]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        [System.Runtime.InteropServices.PreserveSigAttribute()]
        sbyte SetChild([System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string Parent, [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Struct)] object Child, [System.Runtime.InteropServices.ComAliasNameAttribute("BelreVo.Interop.ZendeNia.ChildFlags")] ChildFlags Flags);

        /// <summary>
        /// Has the same shape as DeleteObject, but its flags are a separate enum type, ClearFlags,
        /// so a DeleteFlags value compiles here only through an explicit cast.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(6)]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        [System.Runtime.InteropServices.PreserveSigAttribute()]
        sbyte ClearObject([System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string Name, [System.Runtime.InteropServices.ComAliasNameAttribute("BelreVo.Interop.ZendeNia.ClearFlags")] ClearFlags Flags);

        /// <summary>
        /// The runtime turns the returned VARIANT into a managed object by its VARIANT type:
        /// VT_BSTR becomes string, VT_I4 int and VT_EMPTY null. Callers should test the runtime
        /// type before casting, because an unexpected type throws InvalidCastException at the cast,
        /// not inside this call.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(7)]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        [System.Runtime.InteropServices.PreserveSigAttribute()]
        [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Struct)]
        object GetAttribute([System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string Object, [System.Runtime.InteropServices.ComAliasNameAttribute("BelreVo.Interop.ZendeNia.GetFlags")] GetFlags Flags, [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string Attribute);

        /// <summary>
        /// Args and the result are single VARIANTs, so several values can travel together only as
        /// one value such as an array, which the runtime sends as a SAFEARRAY. The result comes
        /// back under the same conversion rules as GetAttribute.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(8)]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        [System.Runtime.InteropServices.PreserveSigAttribute()]
        [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Struct)]
        object ObjectAction([System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string Object, [System.Runtime.InteropServices.ComAliasNameAttribute("BelreVo.Interop.ZendeNia.ActionFlags")] ActionFlags Flags, [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string Action, [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Struct)] object Args);

        /// <summary>
        /// Takes the same argument list and ChildFlags type as SetChild. Only DispId 9 against 5
        /// tells the control which of the two to run, so swapping the DispIds would silently swap
        /// the operations.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(9)]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        [System.Runtime.InteropServices.PreserveSigAttribute()]
        sbyte UnsetChild([System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string Parent, [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Struct)] object Child, [System.Runtime.InteropServices.ComAliasNameAttribute("BelreVo.Interop.ZendeNia.ChildFlags")] ChildFlags Flags);

        /// <summary>
        /// Adds a Name BSTR between Parent and Child. Invoke matches arguments by position, so a
        /// name passed in the Child slot would reach the control as the child value.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(10)]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        [System.Runtime.InteropServices.PreserveSigAttribute()]
        sbyte SetNamedChild([System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string Parent, [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string Name, [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Struct)] object Child, [System.Runtime.InteropServices.ComAliasNameAttribute("BelreVo.Interop.ZendeNia.ChildFlags")] ChildFlags Flags);

        /// <summary>
        /// The argument list matches SetNamedChild exactly; DispId 12 is the only difference in the
        /// call the control receives.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(12)]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        [System.Runtime.InteropServices.PreserveSigAttribute()]
        sbyte UnsetNamedChild([System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string Parent, [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string Name, [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Struct)] object Child, [System.Runtime.InteropServices.ComAliasNameAttribute("BelreVo.Interop.ZendeNia.ChildFlags")] ChildFlags Flags);

        /// <summary>
        /// Index is an extra 32-bit integer between Flags and Attribute. Apart from that, the call
        /// has SetAttribute's shape under its own DispId, 13, and Value still travels as a VARIANT.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(13)]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        [System.Runtime.InteropServices.PreserveSigAttribute()]
        sbyte SetSubAttribute([System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string Object, [System.Runtime.InteropServices.ComAliasNameAttribute("BelreVo.Interop.ZendeNia.SetFlags")] SetFlags Flags, int Index, [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string Attribute, [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Struct)] object Value);

        /// <summary>
        /// Uses the Object, Flags, Index, Attribute order of SetSubAttribute, without Value. The
        /// VARIANT result converts as in GetAttribute, so a VT_NULL reply arrives as DBNull.Value
        /// while a VT_EMPTY reply arrives as null.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(14)]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        [System.Runtime.InteropServices.PreserveSigAttribute()]
        [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Struct)]
        object GetSubAttribute([System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string Object, [System.Runtime.InteropServices.ComAliasNameAttribute("BelreVo.Interop.ZendeNia.GetFlags")] GetFlags Flags, int Index, [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string Attribute);

        /// <summary>
        /// DispId -552 is the standard OLE DISPID_ABOUTBOX, so this reaches the control's stock
        /// about-box member.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(-552)]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        [System.Runtime.InteropServices.PreserveSigAttribute()]
        void AboutBox();
    }

    /// <summary>
    /// Vtable interface of the chart control; its calls return their result codes as int.
    /// </summary>
    [ComImport, TypeLibType(TypeLibTypeFlags.FDual | TypeLibTypeFlags.FDispatchable), Guid("789152A8-F6BD-412F-9420-1ADC989DE5B5")]
    public interface IFDSChart {
        /// <summary>
        /// This interface is dual and bound by vtable slot. After the three IUnknown and four
        /// IDispatch slots, members take slots in declaration order, so GetAttribute is slot 7 and
        /// UnsetChild slot 16; moving any member changes which native function each call reaches.
        /// Without PreserveSig the runtime throws when the native HRESULT reports failure, and the
        /// declared return type is the native out-retval parameter.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Struct)]
        object GetAttribute([System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string Object, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.ComAliasNameAttribute("BelreVo.Interop.ZendeNia.GetFlags")] GetFlags Flags, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string Attribute);

        /// <summary>
        /// void means the native method has no retval parameter. Only its HRESULT is checked, so a
        /// failure shows up as an exception rather than a return value.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        void ClearAll();

        /// <summary>
        /// Bound by position only, at slot 9; the -550 DispId of the dispatch view plays no part in
        /// this call.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        void Refresh();

        /// <summary>
        /// Every argument is marked In, so the runtime copies it to the native side only and
        /// nothing flows back through it. The int result is the native retval, and a failure
        /// arrives as an exception instead of a code, unlike the sbyte reply of the dispatch view.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        int AddObject([System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string Name, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.ComAliasNameAttribute("BelreVo.Interop.ZendeNia.ObjectType")] ObjectType ObType, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.ComAliasNameAttribute("BelreVo.Interop.ZendeNia.AddFlags")] AddFlags Flags, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string Label, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Struct)] object Data);

        /// <summary>
        /// Slot 11. The name and flags are passed exactly as on the dispatch view, only by position
        /// in the vtable instead of by DispId.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        int DeleteObject([System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string Name, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.ComAliasNameAttribute("BelreVo.Interop.ZendeNia.DeleteFlags")] DeleteFlags Flags);

        /// <summary>
        /// Value converts to a VARIANT under the same MarshalAs Struct rule as on the dispatch
        /// view, so both views send the control the same VARIANT type for the same managed value.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        int SetAttribute([System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string Object, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.ComAliasNameAttribute("BelreVo.Interop.ZendeNia.SetFlags")] SetFlags Flags, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string Attribute, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Struct)] object Value);

        /// <summary>
        /// Slot 13; Child is again a VARIANT chosen by the caller's managed type.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        int SetChild([System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string Parent, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Struct)] object Child, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.ComAliasNameAttribute("BelreVo.Interop.ZendeNia.ChildFlags")] ChildFlags Flags);

        /// <summary>
        /// Slot 14, directly after SetChild; this order has to match the control's native table.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        int ClearObject([System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string Name, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.ComAliasNameAttribute("BelreVo.Interop.ZendeNia.ClearFlags")] ClearFlags Flags);

        /// <summary>
        /// Slot 15. Args and the result are VARIANTs, so the result needs the same type test before
        /// a cast as GetAttribute's.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Struct)]
        object ObjectAction([System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string Object, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.ComAliasNameAttribute("BelreVo.Interop.ZendeNia.ActionFlags")] ActionFlags Flags, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string Action, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Struct)] object Args);

        /// <summary>
        /// Slot 16, the last one in this interface. The named-child calls are on IFDSChart2 and on
        /// the dispatch view.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        int UnsetChild([System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string Parent, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Struct)] object Child, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.ComAliasNameAttribute("BelreVo.Interop.ZendeNia.ChildFlags")] ChildFlags Flags);
    }

    /// <summary>
    /// Second version of IFDSChart, adding the named children.
    /// </summary>
    [ComImport, TypeLibType(TypeLibTypeFlags.FDual | TypeLibTypeFlags.FDispatchable), Guid("2CDD789D-9E0B-44AE-BA3E-29C21C65473C")]
    public interface IFDSChart2 {
        /// <summary>
        /// IFDSChart2 has its own GUID and does not derive from IFDSChart, so casting the control
        /// to it makes the runtime call QueryInterface for that GUID; the cast throws
        /// InvalidCastException if the control does not answer. Its slots differ from IFDSChart's:
        /// ClearAll is slot 7 here but slot 8 there.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        void ClearAll();

        /// <summary>
        /// Slot 8 here, against slot 9 on IFDSChart.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        void Refresh();

        /// <summary>
        /// Slot 9 here, against slot 10 on IFDSChart; arguments and return follow the same rules as
        /// IFDSChart.AddObject.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        int AddObject([System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string Name, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.ComAliasNameAttribute("BelreVo.Interop.ZendeNia.ObjectType")] ObjectType ObType, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.ComAliasNameAttribute("BelreVo.Interop.ZendeNia.AddFlags")] AddFlags Flags, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string Label, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Struct)] object Data);

        /// <summary>
        /// Slot 10.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        int DeleteObject([System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string Name, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.ComAliasNameAttribute("BelreVo.Interop.ZendeNia.DeleteFlags")] DeleteFlags Flags);

        /// <summary>
        /// Slot 11; Value is a VARIANT as on the other views.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        int SetAttribute([System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string Object, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.ComAliasNameAttribute("BelreVo.Interop.ZendeNia.SetFlags")] SetFlags Flags, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string Attribute, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Struct)] object Value);

        /// <summary>
        /// Slot 12.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        int SetChild([System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string Parent, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Struct)] object Child, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.ComAliasNameAttribute("BelreVo.Interop.ZendeNia.ChildFlags")] ChildFlags Flags);

        /// <summary>
        /// Slot 13.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        int ClearObject([System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string Name, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.ComAliasNameAttribute("BelreVo.Interop.ZendeNia.ClearFlags")] ClearFlags Flags);

        /// <summary>
        /// Slot 14, after ClearObject, while IFDSChart puts GetAttribute first at slot 7. A pointer
        /// of one interface called with the other's layout would run the wrong native method.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Struct)]
        object GetAttribute([System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string Object, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.ComAliasNameAttribute("BelreVo.Interop.ZendeNia.GetFlags")] GetFlags Flags, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string Attribute);

        /// <summary>
        /// Slot 15, the first slot at which this interface and IFDSChart hold the same member.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Struct)]
        object ObjectAction([System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string Object, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.ComAliasNameAttribute("BelreVo.Interop.ZendeNia.ActionFlags")] ActionFlags Flags, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string Action, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Struct)] object Args);

        /// <summary>
        /// Slot 16, matching IFDSChart's UnsetChild.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        int UnsetChild([System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string Parent, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Struct)] object Child, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.ComAliasNameAttribute("BelreVo.Interop.ZendeNia.ChildFlags")] ChildFlags Flags);

        /// <summary>
        /// Slot 17. Name comes between Parent and Child, as in the dispatch view's SetNamedChild.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        int SetNamedChild([System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string Parent, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string Name, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Struct)] object Child, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.ComAliasNameAttribute("BelreVo.Interop.ZendeNia.ChildFlags")] ChildFlags Flags);

        /// <summary>
        /// Slot 18, the last slot. The arguments match SetNamedChild.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        int UnsetNamedChild([System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string Parent, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string Name, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Struct)] object Child, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.ComAliasNameAttribute("BelreVo.Interop.ZendeNia.ChildFlags")] ChildFlags Flags);
    }

    /// <summary>
    /// Source interface of the control's events; the negative DispIds are the stock OLE events.
    /// </summary>
    [ComImport, InterfaceType(ComInterfaceType.InterfaceIsIDispatch), TypeLibType(TypeLibTypeFlags.FDispatchable), Guid("81E98FB6-0BBB-4F5F-81A7-0B7DE7672B86")]
    public interface _DFDSChartEvents {
        /// <summary>
        /// The source interface is pure IDispatch, so the control raises each event by calling
        /// Invoke on the sink with its DispId, and the sink matches by DispId, not by name.
        /// ChartEvent carries an event name, two ints x and y, and a VARIANT payload that becomes a
        /// managed object as with GetAttribute.
        /// </summary>
        [DispId(1), MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        void ChartEvent([MarshalAs(UnmanagedType.BStr)] string EventName, int x, int y, [MarshalAs(UnmanagedType.Struct)] object Data);
        /// <summary>
        /// DispId -600 is the standard OLE click event.
        /// </summary>
        [DispId(-600), MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        void Click();
        /// <summary>
        /// DispId -601 is the standard OLE double-click event.
        /// </summary>
        [DispId(-601), MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        void DblClick();
        /// <summary>
        /// DispId -602 is the standard key-down event. KeyCode is by reference, so a value the
        /// handler writes goes back to the control when the call returns, while Shift is passed by
        /// value.
        /// </summary>
        [DispId(-602), MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        void KeyDown(ref short KeyCode, short Shift);
        /// <summary>
        /// DispId -603 is the standard key-press event; KeyAscii is by reference, so the handler
        /// can change the value the control gets back.
        /// </summary>
        [DispId(-603), MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        void KeyPress(ref short KeyAscii);
        /// <summary>
        /// DispId -604 is the standard key-up event, with the same by-reference KeyCode as KeyDown.
        /// </summary>
        [DispId(-604), MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        void KeyUp(ref short KeyCode, short Shift);
        /// <summary>
        /// DispId -605 is the standard mouse-down event. The stdole OLE_XPOS_PIXELS and
        /// OLE_YPOS_PIXELS aliases mark x and y as pixel positions in type-library metadata only;
        /// the values arrive as plain ints.
        /// </summary>
        [DispId(-605), MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        void MouseDown(short Button, short Shift, [ComAliasName("stdole.OLE_XPOS_PIXELS")] int x, [ComAliasName("stdole.OLE_YPOS_PIXELS")] int y);
        /// <summary>
        /// DispId -607 is the standard mouse-up event, with the same parameters as MouseDown.
        /// </summary>
        [DispId(-607), MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        void MouseUp(short Button, short Shift, [ComAliasName("stdole.OLE_XPOS_PIXELS")] int x, [ComAliasName("stdole.OLE_YPOS_PIXELS")] int y);
    }

    /// <summary>
    /// Each delegate mirrors its source method parameter for parameter, including MarshalAs and
    /// by-reference parameters, because an incoming Invoke's arguments are handed to the handler in
    /// this shape. ComVisible(false) keeps the delegates out of what COM sees.
    /// </summary>
    [ComVisible(false)]
    public delegate void _DFDSChartEvents_ChartEventEventHandler([MarshalAs(UnmanagedType.BStr)] string EventName, int x, int y, [MarshalAs(UnmanagedType.Struct)] object Data);

    /// <summary>
    /// Click carries no arguments, so handlers learn nothing about position from it.
    /// </summary>
    [ComVisible(false)]
    public delegate void _DFDSChartEvents_ClickEventHandler();

    /// <summary>
    /// Like Click, the handler gets no arguments.
    /// </summary>
    [ComVisible(false)]
    public delegate void _DFDSChartEvents_DblClickEventHandler();

    /// <summary>
    /// KeyCode is ref, so a handler can replace the key code before control returns to the control.
    /// </summary>
    [ComVisible(false)]
    public delegate void _DFDSChartEvents_KeyDownEventHandler(ref short KeyCode, short Shift);

    /// <summary>
    /// KeyAscii is ref for the same reason as KeyDown's KeyCode.
    /// </summary>
    [ComVisible(false)]
    public delegate void _DFDSChartEvents_KeyPressEventHandler(ref short KeyAscii);

    /// <summary>
    /// Same parameters as the KeyDown handler.
    /// </summary>
    [ComVisible(false)]
    public delegate void _DFDSChartEvents_KeyUpEventHandler(ref short KeyCode, short Shift);

    /// <summary>
    /// Coordinates keep their pixel aliases here so the delegate matches the source method exactly.
    /// </summary>
    [ComVisible(false)]
    public delegate void _DFDSChartEvents_MouseDownEventHandler(short Button, short Shift, [ComAliasName("stdole.OLE_XPOS_PIXELS")] int x, [ComAliasName("stdole.OLE_YPOS_PIXELS")] int y);

    /// <summary>
    /// Same parameters as the MouseDown handler.
    /// </summary>
    [ComVisible(false)]
    public delegate void _DFDSChartEvents_MouseUpEventHandler(short Button, short Shift, [ComAliasName("stdole.OLE_XPOS_PIXELS")] int x, [ComAliasName("stdole.OLE_YPOS_PIXELS")] int y);

    /// <summary>
    /// Managed view of the _DFDSChartEvents source interface.
    /// </summary>
    [TypeLibType(TypeLibTypeFlags.FHidden), ComVisible(false)]
    public interface _DFDSChartEvents_Event {
        /// <summary>
        /// Each event uses the delegate built for the source method of the same name, so a handler
        /// added here has the signature that the control's Invoke supplies.
        /// </summary>
        event _DFDSChartEvents_ChartEventEventHandler ChartEvent;
        event _DFDSChartEvents_ClickEventHandler Click;
        event _DFDSChartEvents_DblClickEventHandler DblClick;
        /// <summary>
        /// A KeyDown handler receives KeyCode by reference, so every attached handler can see and
        /// change the same value.
        /// </summary>
        event _DFDSChartEvents_KeyDownEventHandler KeyDown;
        event _DFDSChartEvents_KeyPressEventHandler KeyPress;
        event _DFDSChartEvents_KeyUpEventHandler KeyUp;
        /// <summary>
        /// MouseDown and MouseUp share one parameter list but keep separate delegate types, so a
        /// handler method fits both only through separate subscriptions.
        /// </summary>
        event _DFDSChartEvents_MouseDownEventHandler MouseDown;
        event _DFDSChartEvents_MouseUpEventHandler MouseUp;
    }

    /// <summary>
    /// Coclass interface of ALVATECChartClass: the chart control with its event source.
    /// </summary>
    [ComImport, Guid("D46AC8A5-9EE2-46FC-B9AE-20E9CCF1E510"), CoClass(typeof(ALVATECChartClass))]
    public interface ALVATECChart : _DFDSChart, _DFDSChartEvents_Event {
    }

    /// <summary>
    /// The events of the source interface on the coclass, forwarded by the runtime like its
    /// methods.
    /// </summary>
    public partial class ALVATECChartClass {
        /// <summary>
        /// virtual extern leaves these events with no managed accessor bodies, so the runtime
        /// supplies add and remove. The delegate type matches _DFDSChartEvents_Event.ChartEvent,
        /// and the two declarations must keep agreeing.
        /// </summary>
        public virtual extern event _DFDSChartEvents_ChartEventEventHandler ChartEvent;
        /// <summary>
        /// Uses the argument-free Click delegate; the same delegate-matching rule holds for each
        /// event below.
        /// </summary>
        public virtual extern event _DFDSChartEvents_ClickEventHandler Click;
        public virtual extern event _DFDSChartEvents_DblClickEventHandler DblClick;
        /// <summary>
        /// Handlers attached here get KeyCode by reference, as in _DFDSChartEvents.KeyDown.
        /// </summary>
        public virtual extern event _DFDSChartEvents_KeyDownEventHandler KeyDown;
        public virtual extern event _DFDSChartEvents_KeyPressEventHandler KeyPress;
        public virtual extern event _DFDSChartEvents_KeyUpEventHandler KeyUp;
        /// <summary>
        /// Receives the Button, Shift and pixel x and y of the stock mouse-down event.
        /// </summary>
        public virtual extern event _DFDSChartEvents_MouseDownEventHandler MouseDown;
        /// <summary>
        /// Same parameters as MouseDown, raised from DispId -607.
        /// </summary>
        public virtual extern event _DFDSChartEvents_MouseUpEventHandler MouseUp;
    }
}
