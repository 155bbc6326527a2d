/*
 * Binds a chart control for COM interop. It declares two dual interfaces for the control's object
 * calls, an event interface wired to an event provider, the coclass interface that joins
 * _DWelleDor with those events, the class part holding the Source property and the events, and
 * explicit event accessors on the provider. Every object call addresses its target by a string
 * name, shapes the operation with a flags enum, and passes data as VARIANTs. IWelleDor2 repeats
 * IWelleDor's members in the same order before adding its own, so both interfaces reach the same
 * first vtable slots.
 */
namespace BelreVo.Interop.WelleDor
{
    using System;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;

    /// <summary>
    /// Dual interface of the chart control: the object calls of _DWelleDor, returning their
    /// result codes as int.
    /// </summary>
    [ComImport, Guid("36519882-1A7E-4A71-B744-F13CD322D5B2"), TypeLibType(TypeLibTypeFlags.FDual | TypeLibTypeFlags.FDispatchable)]
    public interface IWelleDor
    {
        /// <summary>
        /// There is no PreserveSig here, so a failing HRESULT surfaces as a COMException, and each
        /// int below is the method's return value rather than an HRESULT.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        void ClearAll();

        [MethodImpl(MethodImplOptions.InternalCall)]
        void Refresh();

        /// <summary>
        /// Name is the string that DeleteObject, SetAttribute, ClearObject and GetAttribute later
        /// take to address this object. Each flags enum crosses as its integer value; ComAliasName
        /// only records the type library alias. Data crosses as a VARIANT.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        int AddObject([In] [MarshalAs(UnmanagedType.BStr)] string Name, [In] [ComAliasName("BelreVo.Interop.WelleDor.ObjectType")] ObjectType ObType, [In] [ComAliasName("BelreVo.Interop.WelleDor.AddFlags")] AddFlags Flags, [In] [MarshalAs(UnmanagedType.BStr)] string Label, [In] [MarshalAs(UnmanagedType.Struct)] object Data);

        /// <summary>
        /// DeleteFlags and ClearFlags are separate enums, so the compiler rejects passing one
        /// operation's flags to the other.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        int DeleteObject([In] [MarshalAs(UnmanagedType.BStr)] string Name, [In] [ComAliasName("BelreVo.Interop.WelleDor.DeleteFlags")] DeleteFlags Flags);

        /// <summary>
        /// Value is converted from the managed object to a VARIANT: an int becomes VT_I4, a double
        /// VT_R8 and a string VT_BSTR, so the managed type the caller picks decides what the
        /// control sees.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        int SetAttribute([In] [MarshalAs(UnmanagedType.BStr)] string Object, [In] [ComAliasName("BelreVo.Interop.WelleDor.SetFlags")] SetFlags Flags, [In] [MarshalAs(UnmanagedType.BStr)] string Attribute, [In] [MarshalAs(UnmanagedType.Struct)] object Value);

        /// <summary>
        /// Parent is a BSTR name, but Child is a VARIANT. UnsetChild takes the same three arguments
        /// with the same ChildFlags.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        int SetChild([In] [MarshalAs(UnmanagedType.BStr)] string Parent, [In] [MarshalAs(UnmanagedType.Struct)] object Child, [In] [ComAliasName("BelreVo.Interop.WelleDor.ChildFlags")] ChildFlags Flags);

        [MethodImpl(MethodImplOptions.InternalCall)]
        int ClearObject([In] [MarshalAs(UnmanagedType.BStr)] string Name, [In] [ComAliasName("BelreVo.Interop.WelleDor.ClearFlags")] ClearFlags Flags);

        /// <summary>
        /// The result is a VARIANT converted to an object, so callers cast it to the type they
        /// expect for that attribute, and an empty VARIANT arrives as null.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.Struct)]
        object GetAttribute([In] [MarshalAs(UnmanagedType.BStr)] string Object, [In] [ComAliasName("BelreVo.Interop.WelleDor.GetFlags")] GetFlags Flags, [In] [MarshalAs(UnmanagedType.BStr)] string Attribute);

        /// <summary>
        /// Both Args and the result are VARIANTs, so several arguments have to travel as one value;
        /// an object[], for example, marshals as a SAFEARRAY of VARIANT.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.Struct)]
        object ObjectAction([In] [MarshalAs(UnmanagedType.BStr)] string Object, [In] [ComAliasName("BelreVo.Interop.WelleDor.ActionFlags")] ActionFlags Flags, [In] [MarshalAs(UnmanagedType.BStr)] string Action, [In] [MarshalAs(UnmanagedType.Struct)] object Args);

        [MethodImpl(MethodImplOptions.InternalCall)]
        int UnsetChild([In] [MarshalAs(UnmanagedType.BStr)] string Parent, [In] [MarshalAs(UnmanagedType.Struct)] object Child, [In] [ComAliasName("BelreVo.Interop.WelleDor.ChildFlags")] ChildFlags Flags);
    }

    /// <summary>
    /// Second version of IWelleDor, adding the named children.
    /// </summary>
    [ComImport, Guid("0F2743EC-621A-43B6-939B-D95845EDD76F"), TypeLibType(TypeLibTypeFlags.FDual | TypeLibTypeFlags.FDispatchable)]
    public interface IWelleDor2
    {
        /// <summary>
        /// The nine inherited members are repeated first, in the order IWelleDor uses. On a dual
        /// interface each method's slot follows declaration order, so reordering them would send
        /// calls to the wrong control method.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        void ClearAll();

        [MethodImpl(MethodImplOptions.InternalCall)]
        void Refresh();

        [MethodImpl(MethodImplOptions.InternalCall)]
        int AddObject([In] [MarshalAs(UnmanagedType.BStr)] string Name, [In] [ComAliasName("BelreVo.Interop.WelleDor.ObjectType")] ObjectType ObType, [In] [ComAliasName("BelreVo.Interop.WelleDor.AddFlags")] AddFlags Flags, [In] [MarshalAs(UnmanagedType.BStr)] string Label, [In] [MarshalAs(UnmanagedType.Struct)] object Data);

        [MethodImpl(MethodImplOptions.InternalCall)]
        int DeleteObject([In] [MarshalAs(UnmanagedType.BStr)] string Name, [In] [ComAliasName("BelreVo.Interop.WelleDor.DeleteFlags")] DeleteFlags Flags);

        [MethodImpl(MethodImplOptions.InternalCall)]
        int SetAttribute([In] [MarshalAs(UnmanagedType.BStr)] string Object, [In] [ComAliasName("BelreVo.Interop.WelleDor.SetFlags")] SetFlags Flags, [In] [MarshalAs(UnmanagedType.BStr)] string Attribute, [In] [MarshalAs(UnmanagedType.Struct)] object Value);

        [MethodImpl(MethodImplOptions.InternalCall)]
        int SetChild([In] [MarshalAs(UnmanagedType.BStr)] string Parent, [In] [MarshalAs(UnmanagedType.Struct)] object Child, [In] [ComAliasName("BelreVo.Interop.WelleDor.ChildFlags")] ChildFlags Flags);

        [MethodImpl(MethodImplOptions.InternalCall)]
        int ClearObject([In] [MarshalAs(UnmanagedType.BStr)] string Name, [In] [ComAliasName("BelreVo.Interop.WelleDor.ClearFlags")] ClearFlags Flags);

        [MethodImpl(MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.Struct)]
        object GetAttribute([In] [MarshalAs(UnmanagedType.BStr)] string Object, [In] [ComAliasName("BelreVo.Interop.WelleDor.GetFlags")] GetFlags Flags, [In] [MarshalAs(UnmanagedType.BStr)] string Attribute);

        [MethodImpl(MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.Struct)]
        object ObjectAction([In] [MarshalAs(UnmanagedType.BStr)] string Object, [In] [ComAliasName("BelreVo.Interop.WelleDor.ActionFlags")] ActionFlags Flags, [In] [MarshalAs(UnmanagedType.BStr)] string Action, [In] [MarshalAs(UnmanagedType.Struct)] object Args);

        [MethodImpl(MethodImplOptions.InternalCall)]
        int UnsetChild([In] [MarshalAs(UnmanagedType.BStr)] string Parent, [In] [MarshalAs(UnmanagedType.Struct)] object Child, [In] [ComAliasName("BelreVo.Interop.WelleDor.ChildFlags")] ChildFlags Flags);

        /// <summary>
        /// Added after the repeated members so the earlier slots stay in place. Name gives the link
        /// between Parent and Child its own string, and UnsetNamedChild takes all four arguments
        /// again.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        int SetNamedChild([In] [MarshalAs(UnmanagedType.BStr)] string Parent, [In] [MarshalAs(UnmanagedType.BStr)] string Name, [In] [MarshalAs(UnmanagedType.Struct)] object Child, [In] [ComAliasName("BelreVo.Interop.WelleDor.ChildFlags")] ChildFlags Flags);

        [MethodImpl(MethodImplOptions.InternalCall)]
        int UnsetNamedChild([In] [MarshalAs(UnmanagedType.BStr)] string Parent, [In] [MarshalAs(UnmanagedType.BStr)] string Name, [In] [MarshalAs(UnmanagedType.Struct)] object Child, [In] [ComAliasName("BelreVo.Interop.WelleDor.ChildFlags")] ChildFlags Flags);
    }

    /// <summary>
    /// Managed view of the _DWelleDorEvents source interface, connected through
    /// _DWelleDorEvents_EventProvider.
    /// </summary>
    [ComEventInterface(typeof(_DWelleDorEvents), typeof(_DWelleDorEvents_EventProvider)), TypeLibType(TypeLibTypeFlags.FHidden), ComVisible(false)]
    public interface _DWelleDorEvents_Event
    {
        /// <summary>
        /// ComEventInterface sends subscriptions made through this interface to
        /// _DWelleDorEvents_EventProvider, whose explicit accessors are declared below.
        /// </summary>
        event _DWelleDorEvents_ChartEventEventHandler ChartEvent;
        event _DWelleDorEvents_ClickEventHandler Click;
        event _DWelleDorEvents_DblClickEventHandler DblClick;
        event _DWelleDorEvents_KeyDownEventHandler KeyDown;
        event _DWelleDorEvents_KeyPressEventHandler KeyPress;
        event _DWelleDorEvents_KeyUpEventHandler KeyUp;
        event _DWelleDorEvents_MouseDownEventHandler MouseDown;
        event _DWelleDorEvents_MouseUpEventHandler MouseUp;
    }

    /// <summary>
    /// Coclass interface of WelleDorClass: the chart control with its event source.
    /// </summary>
    [ComImport, Guid("12759363-C6B8-11D2-9763-0080C7ED10DA"), CoClass(typeof(WelleDorClass))]
    public interface WelleDor : _DWelleDor, _DWelleDorEvents_Event
    {
    }

    /// <summary>
    /// The Source property and the events of the source interface on the coclass, forwarded by
    /// the runtime like its methods.
    /// </summary>
	public partial class WelleDorClass
	{
		/// <summary>
		/// DispId 11 selects the property when the control is reached through IDispatch. Both
		/// accessors marshal the value as a BSTR.
		/// </summary>
		[DispId(11)]
		public virtual extern string Source { [MethodImpl(MethodImplOptions.InternalCall)] [return: MarshalAs(UnmanagedType.BStr)] get; [MethodImpl(MethodImplOptions.InternalCall)] [param: MarshalAs(UnmanagedType.BStr)] set; }

		/// <summary>
		/// Like the Source accessors, these events are extern and have no managed body. Their
		/// delegate types are the same as in _DWelleDorEvents_Event.
		/// </summary>
		public virtual extern event _DWelleDorEvents_ChartEventEventHandler ChartEvent;
		public virtual extern event _DWelleDorEvents_ClickEventHandler Click;
		public virtual extern event _DWelleDorEvents_DblClickEventHandler DblClick;
		public virtual extern event _DWelleDorEvents_KeyDownEventHandler KeyDown;
		public virtual extern event _DWelleDorEvents_KeyPressEventHandler KeyPress;
		public virtual extern event _DWelleDorEvents_KeyUpEventHandler KeyUp;
		public virtual extern event _DWelleDorEvents_MouseDownEventHandler MouseDown;
		public virtual extern event _DWelleDorEvents_MouseUpEventHandler MouseUp;
	}

    /// <summary>
    /// The events of _DWelleDorEvents_Event, each attached and detached through the provider's
    /// add_ and remove_ methods.
    /// </summary>
    internal sealed partial class _DWelleDorEvents_EventProvider
    {
        /// <summary>
        /// Because these events are implemented explicitly, the accessors can be reached only
        /// through a reference typed as _DWelleDorEvents_Event, and the provider exposes no public
        /// ChartEvent of its own.
        /// </summary>
        event _DWelleDorEvents_ChartEventEventHandler _DWelleDorEvents_Event.ChartEvent
        {
            add { add_ChartEvent(value); }
            remove { remove_ChartEvent(value); }
        }
        event _DWelleDorEvents_ClickEventHandler _DWelleDorEvents_Event.Click
        {
            add { add_Click(value); }
            remove { remove_Click(value); }
        }
        event _DWelleDorEvents_DblClickEventHandler _DWelleDorEvents_Event.DblClick
        {
            add { add_DblClick(value); }
            remove { remove_DblClick(value); }
        }
        /// <summary>
        /// Neither accessor checks value, so null and duplicate handlers are passed on to
        /// add_KeyDown and remove_KeyDown unchanged. The same holds for every event here.
        /// </summary>
        event _DWelleDorEvents_KeyDownEventHandler _DWelleDorEvents_Event.KeyDown
        {
            add { add_KeyDown(value); }
            remove { remove_KeyDown(value); }
        }
        event _DWelleDorEvents_KeyPressEventHandler _DWelleDorEvents_Event.KeyPress
        {
            add { add_KeyPress(value); }
            remove { remove_KeyPress(value); }
        }
        event _DWelleDorEvents_KeyUpEventHandler _DWelleDorEvents_Event.KeyUp
        {
            add { add_KeyUp(value); }
            remove { remove_KeyUp(value); }
        }
        event _DWelleDorEvents_MouseDownEventHandler _DWelleDorEvents_Event.MouseDown
        {
            add { add_MouseDown(value); }
            remove { remove_MouseDown(value); }
        }
        event _DWelleDorEvents_MouseUpEventHandler _DWelleDorEvents_Event.MouseUp
        {
            add { add_MouseUp(value); }
            remove { remove_MouseUp(value); }
        }
    }
}
