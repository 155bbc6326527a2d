/*
 * Declares a managed wrapper for a COM chart control, plus enums used as its argument and mode
 * values. The class is marked ComImport and has no managed bodies: each member is extern with
 * runtime-supplied code, so the CLR forwards every call to the native object created from the
 * CLSID in its Guid attribute. String arguments travel as BSTRs and object arguments as VARIANTs.
 * All chart state lives in the native object, which is reached through public members dispatched
 * by DispId or through explicit IFDSChart and IFDSChart2 implementations. The ComSourceInterfaces
 * attribute names the interface the runtime connects when callers subscribe to the control's
 * events.
 */
namespace BelreVo.Interop.ZendeNia {
    [System.Runtime.InteropServices.TypeLibTypeAttribute(System.Runtime.InteropServices.TypeLibTypeFlags.FCanCreate | System.Runtime.InteropServices.TypeLibTypeFlags.FControl)]
    [System.Runtime.InteropServices.GuidAttribute("7B02E914-3F7E-416B-B627-80B74848EE10")]
    [System.Runtime.InteropServices.ComImportAttribute()]
    [System.Runtime.InteropServices.ComSourceInterfacesAttribute("BelreVo.Interop.ZendeNia._DFDSChartEvents\0")]
    [System.Runtime.InteropServices.ClassInterfaceAttribute(System.Runtime.InteropServices.ClassInterfaceType.None)]
    public partial class ALVATECChartClass : _DFDSChart, ALVATECChart, _DFDSChartEvents_Event, IFDSChart, IFDSChart2 {
        
        /// <summary>
        /// Clears the chart through DispId 1 and has no result. PreserveSig keeps the declared
        /// signature as the native one, so the runtime does not treat a trailing out parameter as
        /// the return value.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1)]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        [System.Runtime.InteropServices.PreserveSigAttribute()]
        public virtual extern void ClearAll();
        
        /// <summary>
        /// DispId -550 is the standard OLE dispatch id for Refresh. Hosts and containers that call
        /// refresh by that well-known id reach this same method.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(-550)]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        [System.Runtime.InteropServices.PreserveSigAttribute()]
        public virtual extern void Refresh();
        
        /// <summary>
        /// Adds an object to the chart through DispId 2 and returns a one-byte signed status in the
        /// range -128 to 127. Name and Label are marshalled as BSTRs. Data becomes a VARIANT, so a
        /// boxed int arrives as VT_I4, a string as VT_BSTR and a null reference as VT_EMPTY. ObType
        /// and Flags cross as their underlying integer values, so an undefined enum value is passed
        /// through unchanged.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(2)]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        [System.Runtime.InteropServices.PreserveSigAttribute()]
        public virtual extern sbyte AddObject([System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string Name, [System.Runtime.InteropServices.ComAliasNameAttribute("BelreVo.Interop.ZendeNia.ObjectType")] ObjectType ObType, [System.Runtime.InteropServices.ComAliasNameAttribute("BelreVo.Interop.ZendeNia.AddFlags")] AddFlags Flags, [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string Label, [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Struct)] object Data);
        
        /// <summary>
        /// Removes the object named by Name through DispId 4's neighbour, DispId 3. The result is
        /// the same sbyte status type that AddObject returns, so callers can check both in the same
        /// way.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(3)]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        [System.Runtime.InteropServices.PreserveSigAttribute()]
        public virtual extern sbyte DeleteObject([System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string Name, [System.Runtime.InteropServices.ComAliasNameAttribute("BelreVo.Interop.ZendeNia.DeleteFlags")] DeleteFlags Flags);
        
        /// <summary>
        /// Stores Value under the string key Attribute on the object named by Object. Value is
        /// marshalled as a VARIANT, so its managed type decides the variant type the control
        /// receives, for example a boxed double arrives as VT_R8.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(4)]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        [System.Runtime.InteropServices.PreserveSigAttribute()]
        public virtual extern sbyte SetAttribute([System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string Object, [System.Runtime.InteropServices.ComAliasNameAttribute("BelreVo.Interop.ZendeNia.SetFlags")] SetFlags Flags, [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string Attribute, [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Struct)] object Value);
        
        /// <summary>
        /// Child is declared as object rather than string, so whatever the caller passes is wrapped
        /// in a VARIANT. The same slot can therefore carry a name string, a number or a COM object,
        /// and the control receives whichever variant type that produces.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(5)]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        [System.Runtime.InteropServices.PreserveSigAttribute()]
        public virtual extern sbyte SetChild([System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string Parent, [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Struct)] object Child, [System.Runtime.InteropServices.ComAliasNameAttribute("BelreVo.Interop.ZendeNia.ChildFlags")] ChildFlags Flags);
        
        /// <summary>
        /// Clears the object named by Name under the given ClearFlags through DispId 6. The result
        /// is the sbyte status type shared by the other mutating members.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(6)]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        [System.Runtime.InteropServices.PreserveSigAttribute()]
        public virtual extern sbyte ClearObject([System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string Name, [System.Runtime.InteropServices.ComAliasNameAttribute("BelreVo.Interop.ZendeNia.ClearFlags")] ClearFlags Flags);
        
        /// <summary>
        /// Reads an attribute back as a VARIANT that the runtime turns into a managed object: VT_I4
        /// becomes a boxed int, VT_BSTR a string and VT_EMPTY a null reference. Callers must cast
        /// or test the result, because its runtime type follows what the control returns.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(7)]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        [System.Runtime.InteropServices.PreserveSigAttribute()]
        [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Struct)]
        public virtual extern object GetAttribute([System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string Object, [System.Runtime.InteropServices.ComAliasNameAttribute("BelreVo.Interop.ZendeNia.GetFlags")] GetFlags Flags, [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string Attribute);
        
        /// <summary>
        /// Runs the named Action on Object, passing Args as one VARIANT. Several values can only
        /// reach the control if they are packed into a single object such as an array. The result
        /// comes back as an object in the same way as GetAttribute's.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(8)]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        [System.Runtime.InteropServices.PreserveSigAttribute()]
        [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Struct)]
        public virtual extern object ObjectAction([System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string Object, [System.Runtime.InteropServices.ComAliasNameAttribute("BelreVo.Interop.ZendeNia.ActionFlags")] ActionFlags Flags, [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string Action, [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Struct)] object Args);
        
        /// <summary>
        /// Mirrors SetChild through DispId 9, with the same VARIANT-typed Child parameter and the
        /// same ChildFlags type. Passing a different Child value type than was used when linking
        /// changes what the control receives.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(9)]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        [System.Runtime.InteropServices.PreserveSigAttribute()]
        public virtual extern sbyte UnsetChild([System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string Parent, [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Struct)] object Child, [System.Runtime.InteropServices.ComAliasNameAttribute("BelreVo.Interop.ZendeNia.ChildFlags")] ChildFlags Flags);
        
        /// <summary>
        /// Like SetChild, but with an extra BSTR Name between Parent and Child. Argument order
        /// matters here, because Name and Parent are both strings and swapping them still compiles.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(10)]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        [System.Runtime.InteropServices.PreserveSigAttribute()]
        public virtual extern sbyte SetNamedChild([System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string Parent, [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string Name, [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Struct)] object Child, [System.Runtime.InteropServices.ComAliasNameAttribute("BelreVo.Interop.ZendeNia.ChildFlags")] ChildFlags Flags);
        
        /// <summary>
        /// Counterpart of SetNamedChild at DispId 12, with the same four parameters in the same
        /// order. The Name, Child and Flags given here are the ones the control uses to pick the
        /// link to remove.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(12)]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        [System.Runtime.InteropServices.PreserveSigAttribute()]
        public virtual extern sbyte UnsetNamedChild([System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string Parent, [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string Name, [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Struct)] object Child, [System.Runtime.InteropServices.ComAliasNameAttribute("BelreVo.Interop.ZendeNia.ChildFlags")] ChildFlags Flags);
        
        /// <summary>
        /// Same as SetAttribute but with an int Index placed between Flags and Attribute. Index
        /// crosses as a four-byte integer, so the control sees exactly the value passed, including
        /// negative values.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(13)]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        [System.Runtime.InteropServices.PreserveSigAttribute()]
        public virtual extern sbyte SetSubAttribute([System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string Object, [System.Runtime.InteropServices.ComAliasNameAttribute("BelreVo.Interop.ZendeNia.SetFlags")] SetFlags Flags, int Index, [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string Attribute, [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Struct)] object Value);
        
        /// <summary>
        /// Indexed read matching SetSubAttribute: the same Object, Flags, Index and Attribute
        /// order, with the result returned as a VARIANT-derived object like GetAttribute's.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(14)]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        [System.Runtime.InteropServices.PreserveSigAttribute()]
        [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Struct)]
        public virtual extern object GetSubAttribute([System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string Object, [System.Runtime.InteropServices.ComAliasNameAttribute("BelreVo.Interop.ZendeNia.GetFlags")] GetFlags Flags, int Index, [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string Attribute);
        
        /// <summary>
        /// DispId -552 is the standard OLE dispatch id for AboutBox, which lets containers invoke
        /// it by that well-known id.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(-552)]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        [System.Runtime.InteropServices.PreserveSigAttribute()]
        public virtual extern void AboutBox();
        
        /// <summary>
        /// Explicit implementation reachable only through a reference typed as IFDSChart, for
        /// example ((IFDSChart)chart).GetAttribute(...). It carries no DispId, and the In attribute
        /// on each parameter marks it as input-only, so nothing is copied back into the caller's
        /// arguments.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Struct)]
        extern object IFDSChart.GetAttribute([System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string Object, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.ComAliasNameAttribute("BelreVo.Interop.ZendeNia.GetFlags")] GetFlags Flags, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string Attribute);
        
        /// <summary>
        /// Reached only through a cast to IFDSChart. It shares the native object, so clearing here
        /// affects the same chart state the public ClearAll acts on.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        extern void IFDSChart.ClearAll();
        
        /// <summary>
        /// Explicit IFDSChart form of Refresh. It has no return value, matching the public member.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        extern void IFDSChart.Refresh();
        
        /// <summary>
        /// Unlike the public AddObject's sbyte, this form returns a four-byte int. A caller
        /// switching from the class member to the interface member gets a wider result type and
        /// should compare statuses accordingly.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        extern int IFDSChart.AddObject([System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string Name, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.ComAliasNameAttribute("BelreVo.Interop.ZendeNia.ObjectType")] ObjectType ObType, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.ComAliasNameAttribute("BelreVo.Interop.ZendeNia.AddFlags")] AddFlags Flags, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string Label, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Struct)] object Data);
        
        /// <summary>
        /// Explicit IFDSChart DeleteObject, returning int rather than sbyte, with all parameters
        /// marked input-only.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        extern int IFDSChart.DeleteObject([System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string Name, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.ComAliasNameAttribute("BelreVo.Interop.ZendeNia.DeleteFlags")] DeleteFlags Flags);
        
        /// <summary>
        /// Explicit IFDSChart SetAttribute. Value is still marshalled as a VARIANT and the result
        /// is an int status.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        extern int IFDSChart.SetAttribute([System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string Object, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.ComAliasNameAttribute("BelreVo.Interop.ZendeNia.SetFlags")] SetFlags Flags, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string Attribute, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Struct)] object Value);
        
        /// <summary>
        /// Explicit IFDSChart SetChild. The parameter order is Parent, Child, Flags, the same as
        /// the public member, so calls can move between the two forms without reordering.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        extern int IFDSChart.SetChild([System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string Parent, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Struct)] object Child, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.ComAliasNameAttribute("BelreVo.Interop.ZendeNia.ChildFlags")] ChildFlags Flags);
        
        /// <summary>
        /// Explicit IFDSChart ClearObject with an int result.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        extern int IFDSChart.ClearObject([System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string Name, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.ComAliasNameAttribute("BelreVo.Interop.ZendeNia.ClearFlags")] ClearFlags Flags);
        
        /// <summary>
        /// Explicit IFDSChart ObjectAction. Both Args and the result are VARIANT-marshalled
        /// objects.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Struct)]
        extern object IFDSChart.ObjectAction([System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string Object, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.ComAliasNameAttribute("BelreVo.Interop.ZendeNia.ActionFlags")] ActionFlags Flags, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string Action, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Struct)] object Args);
        
        /// <summary>
        /// Explicit IFDSChart UnsetChild, matching SetChild's parameters and returning int.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        extern int IFDSChart.UnsetChild([System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string Parent, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Struct)] object Child, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.ComAliasNameAttribute("BelreVo.Interop.ZendeNia.ChildFlags")] ChildFlags Flags);
        
        /// <summary>
        /// Explicit IFDSChart2 members follow. They are reached only through a reference typed as
        /// IFDSChart2 and forward to the same native object as the IFDSChart and public forms.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        extern void IFDSChart2.ClearAll();
        
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        extern void IFDSChart2.Refresh();
        
        /// <summary>
        /// IFDSChart2 AddObject returns int, the same width as the IFDSChart form and wider than
        /// the public sbyte form.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        extern int IFDSChart2.AddObject([System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string Name, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.ComAliasNameAttribute("BelreVo.Interop.ZendeNia.ObjectType")] ObjectType ObType, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.ComAliasNameAttribute("BelreVo.Interop.ZendeNia.AddFlags")] AddFlags Flags, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string Label, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Struct)] object Data);
        
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        extern int IFDSChart2.DeleteObject([System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string Name, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.ComAliasNameAttribute("BelreVo.Interop.ZendeNia.DeleteFlags")] DeleteFlags Flags);
        
        /// <summary>
        /// IFDSChart2 SetAttribute. Value is converted to a VARIANT exactly as in the other two
        /// forms.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        extern int IFDSChart2.SetAttribute([System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string Object, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.ComAliasNameAttribute("BelreVo.Interop.ZendeNia.SetFlags")] SetFlags Flags, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string Attribute, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Struct)] object Value);
        
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        extern int IFDSChart2.SetChild([System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string Parent, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Struct)] object Child, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.ComAliasNameAttribute("BelreVo.Interop.ZendeNia.ChildFlags")] ChildFlags Flags);
        
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        extern int IFDSChart2.ClearObject([System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string Name, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.ComAliasNameAttribute("BelreVo.Interop.ZendeNia.ClearFlags")] ClearFlags Flags);
        
        /// <summary>
        /// IFDSChart2 GetAttribute, returning the VARIANT result as a managed object.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Struct)]
        extern object IFDSChart2.GetAttribute([System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string Object, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.ComAliasNameAttribute("BelreVo.Interop.ZendeNia.GetFlags")] GetFlags Flags, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string Attribute);
        
        /// <summary>
        /// IFDSChart2 ObjectAction, with Args passed and the result returned as VARIANT-marshalled
        /// objects.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Struct)]
        extern object IFDSChart2.ObjectAction([System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string Object, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.ComAliasNameAttribute("BelreVo.Interop.ZendeNia.ActionFlags")] ActionFlags Flags, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string Action, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Struct)] object Args);
        
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        extern int IFDSChart2.UnsetChild([System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string Parent, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Struct)] object Child, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.ComAliasNameAttribute("BelreVo.Interop.ZendeNia.ChildFlags")] ChildFlags Flags);
        
        /// <summary>
        /// IFDSChart2 SetNamedChild. Like the public form, two BSTR arguments come first, so Parent
        /// and Name must not be swapped.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        extern int IFDSChart2.SetNamedChild([System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string Parent, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string Name, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Struct)] object Child, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.ComAliasNameAttribute("BelreVo.Interop.ZendeNia.ChildFlags")] ChildFlags Flags);
        
        /// <summary>
        /// IFDSChart2 UnsetNamedChild, taking the same four parameters in the same order as
        /// SetNamedChild and returning int.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        extern int IFDSChart2.UnsetNamedChild([System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string Parent, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string Name, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Struct)] object Child, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.ComAliasNameAttribute("BelreVo.Interop.ZendeNia.ChildFlags")] ChildFlags Flags);
    }
    
    /// <summary>
    /// Selects a retracement mode. Values 0 to 3 are consecutive, so
    /// default(FibonacciRetracementsMode) is RETRACEMENTS_MODE_AUTO.
    /// </summary>
    public enum FibonacciRetracementsMode {
        
        /// <summary>
        /// Value 0, so any field of this type that is never assigned reads as this member.
        /// </summary>
        RETRACEMENTS_MODE_AUTO = 0,
        
        RETRACEMENTS_MODE_REVERSE_AUTO = 1,
        
        RETRACEMENTS_MODE_UPTREND = 2,
        
        RETRACEMENTS_MODE_DOWNTREND = 3,
    }
    
    /// <summary>
    /// Weights run from 100 to 900 on the scale that Windows LOGFONT weights use. Only five values
    /// are named, so casting 600 gives a valid but unnamed value, and default(FontWeights) is 0,
    /// which matches no member.
    /// </summary>
    public enum FontWeights {
        
        /// <summary>
        /// 100, the lightest named weight.
        /// </summary>
        FC_WEIGHT_THIN = 100,
        
        /// <summary>
        /// 400, the ordinary text weight on this scale.
        /// </summary>
        FC_WEIGHT_NORMAL = 400,
        
        FC_WEIGHT_MEDIUM = 500,
        
        /// <summary>
        /// 700, the bold weight on this scale.
        /// </summary>
        FC_WEIGHT_BOLD = 700,
        
        /// <summary>
        /// 900, the heaviest named weight.
        /// </summary>
        FC_WEIGHT_HEAVY = 900,
    }
    
    /// <summary>
    /// Two consecutive codes. Its default, 0, is FORMAT_ANNOTATIONS.
    /// </summary>
    public enum FormatType {
        
        FORMAT_ANNOTATIONS = 0,
        
        FORMAT_QUICKLABELS = 1,
    }
    
    /// <summary>
    /// The values are consecutive codes, not bits, and the enum has no Flags attribute. OR-ing
    /// GET_DEFAULT_FLAG (1) with GET_IF_DEFAULT_FLAG (2) gives 3, which is GET_ROOT_FLAG, so pass
    /// exactly one member rather than combining them.
    /// </summary>
    public enum GetFlags {
        
        /// <summary>
        /// 0, which Default also equals. Because two names share 0, which name ToString prints for
        /// that value is not fixed, so code should compare the numeric value rather than the
        /// string.
        /// </summary>
        GET_NO_FLAGS = 0,
        
        GET_DEFAULT_FLAG = 1,
        
        /// <summary>
        /// 2 on its own; see the note on combining values.
        /// </summary>
        GET_IF_DEFAULT_FLAG = 2,
        
        GET_ROOT_FLAG = 3,
        
        GET_IF_ROOT_FLAG = 4,
        
        /// <summary>
        /// 5, the highest of the GET_ members. ReturnInt continues the sequence with 6.
        /// </summary>
        GET_PROPERTY_FLAG = 5,

        /// <summary>
        /// The names 044's formatter uses: the plain lookup, and the value asked for as an int.
        /// </summary>
        Default = GET_NO_FLAGS,

        /// <summary>
        /// 6 is one past GET_PROPERTY_FLAG. Casting 6 to GetFlags therefore names this member, and
        /// it crosses to the control as a plain 6 like every other member.
        /// </summary>
        ReturnInt = 6,
    }
    
    /// <summary>
    /// Gradient fill styles numbered 0 to 4. The default, 0, is GRADIENT_NONE, so an unset field
    /// means no gradient.
    /// </summary>
    public enum GradientStyle {
        
        /// <summary>
        /// 0, so a zeroed value selects no gradient.
        /// </summary>
        GRADIENT_NONE = 0,
        
        GRADIENT_HALF = 1,
        
        GRADIENT_FULL_IO = 2,
        
        GRADIENT_FULL_OI = 3,
        
        /// <summary>
        /// 4, the highest style value.
        /// </summary>
        GRADIENT_RADIAL = 4,
    }
    
    /// <summary>
    /// Hatch patterns numbered 0 to 5. The default, 0, is FC_HATCH_HORIZONTAL, so an unset field
    /// still selects a pattern rather than none.
    /// </summary>
    public enum HatchStyle {
        
        /// <summary>
        /// 0, which makes horizontal hatching the zero value of this type.
        /// </summary>
        FC_HATCH_HORIZONTAL = 0,
        
        FC_HATCH_VERTICAL = 1,
        
        FC_HATCH_FDIAGONAL = 2,
        
        FC_HATCH_BDIAGONAL = 3,
        
        FC_HATCH_CROSS = 4,
        
        FC_HATCH_DIAGCROSS = 5,
    }
    
    /// <summary>
    /// Values are -1, 0, 1 and 2. The underlying type is int, so negative values are valid and -1
    /// is preserved when it reaches the control.
    /// </summary>
    public enum HorizontalEnd {
        
        /// <summary>
        /// -1, the only negative member.
        /// </summary>
        HE_LEFT = -1,
        
        /// <summary>
        /// 0, so default(HorizontalEnd) is HE_BOTH rather than HE_NONE, and an unassigned field
        /// selects both ends.
        /// </summary>
        HE_BOTH = 0,
        
        HE_RIGHT = 1,
        
        /// <summary>
        /// 2, placed after HE_RIGHT instead of at 0. An unset value therefore does not mean none.
        /// </summary>
        HE_NONE = 2,
    }
}
