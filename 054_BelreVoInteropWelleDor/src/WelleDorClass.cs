/*
 * Binds the COM control named by the Guid attribute to managed code. Creating the class with new
 * creates the COM object, and every member here is extern, so each call is forwarded to that
 * object with no managed body. The same operations are reachable three ways: public methods marked
 * PreserveSig that return sbyte, and explicit IWelleDor and IWelleDor2 members that return int.
 * Only IWelleDor2 adds the named-child calls. Strings cross as BSTR, and object arguments and
 * results cross as VARIANT. Events are raised through the source interface named in
 * ComSourceInterfaces, whose string is a null-terminated list of interface names.
 */
using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace BelreVo.Interop.WelleDor
{
	[ComImport]
	[Guid("12759365-C6B8-11D2-9763-0080C7ED10DA")]
	[ClassInterface(ClassInterfaceType.None)]
	[ComSourceInterfaces("BelreVo.Interop.WelleDor._DWelleDorEvents\0")]
	[TypeLibType((TypeLibTypeFlags.FControl | TypeLibTypeFlags.FCanCreate))]
	public partial class WelleDorClass : _DWelleDor, WelleDor, _DWelleDorEvents_Event, IWelleDor, IWelleDor2
	{
		/// <summary>
		/// Each DispId ties a public method to a member of the control's dispatch interface, so the
		/// numbers must stay as the type library gives them and must not be renumbered.
		/// </summary>
		[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
		[DispId(1)]
		public extern virtual void ClearAll();

		/// <summary>
		/// Negative dispatch IDs are a range COM reserves for standard members, which is why this
		/// one sits outside the 1 to 14 sequence used by the custom methods.
		/// </summary>
		[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
		[DispId(-550)]
		public extern virtual void Refresh();

		/// <summary>
		/// Returns sbyte here, but the same call through IWelleDor or IWelleDor2 returns int, so
		/// status values must fit a signed byte for both views to agree.
		/// </summary>
		[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
		[DispId(2)]
		public extern virtual sbyte AddObject([MarshalAs(UnmanagedType.BStr)] string Name, [ComAliasName("BelreVo.Interop.WelleDor.ObjectType")] ObjectType ObType, [ComAliasName("BelreVo.Interop.WelleDor.AddFlags")] AddFlags Flags, [MarshalAs(UnmanagedType.BStr)] string Label, [MarshalAs(UnmanagedType.Struct)] object Data);

		/// <summary>
		/// ComAliasName only records the alias name from the type library; it does not change how
		/// the Flags value is marshalled.
		/// </summary>
		[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
		[DispId(3)]
		public extern virtual sbyte DeleteObject([MarshalAs(UnmanagedType.BStr)] string Name, [ComAliasName("BelreVo.Interop.WelleDor.DeleteFlags")] DeleteFlags Flags);

		/// <summary>
		/// UnmanagedType.Struct on an object parameter marshals it as a VARIANT, so Value can carry
		/// any type the runtime can convert, and a null reference arrives as an empty VARIANT.
		/// </summary>
		[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(4)]
        public extern virtual sbyte SetAttribute([MarshalAs(UnmanagedType.BStr)] string Object, [ComAliasName("BelreVo.Interop.WelleDor.SetFlags")] SetFlags Flags, [MarshalAs(UnmanagedType.BStr)] string Attribute, [MarshalAs(UnmanagedType.Struct)] object Value);

		/// <summary>
		/// Parent is a BSTR, but Child is a VARIANT, so the two parameters are not interchangeable
		/// even though both identify objects.
		/// </summary>
		[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
		[DispId(5)]
		public extern virtual sbyte SetChild([MarshalAs(UnmanagedType.BStr)] string Parent, [MarshalAs(UnmanagedType.Struct)] object Child, [ComAliasName("BelreVo.Interop.WelleDor.ChildFlags")] ChildFlags Flags);

		[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
		[DispId(6)]
		public extern virtual sbyte ClearObject([MarshalAs(UnmanagedType.BStr)] string Name, [ComAliasName("BelreVo.Interop.WelleDor.ClearFlags")] ClearFlags Flags);

		/// <summary>
		/// The VARIANT result is converted to a managed object, so callers must cast it and must
		/// handle null, which is what an empty VARIANT becomes.
		/// </summary>
		[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
		[DispId(7)]
		[return: MarshalAs(UnmanagedType.Struct)]
		public extern virtual object GetAttribute([MarshalAs(UnmanagedType.BStr)] string Object, [ComAliasName("BelreVo.Interop.WelleDor.GetFlags")] GetFlags Flags, [MarshalAs(UnmanagedType.BStr)] string Attribute);

		/// <summary>
		/// Both Args and the result are VARIANTs, and Args is the only argument slot, so several
		/// values have to be packed into one, for example an array.
		/// </summary>
		[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
		[DispId(8)]
		[return: MarshalAs(UnmanagedType.Struct)]
		public extern virtual object ObjectAction([MarshalAs(UnmanagedType.BStr)] string Object, [ComAliasName("BelreVo.Interop.WelleDor.ActionFlags")] ActionFlags Flags, [MarshalAs(UnmanagedType.BStr)] string Action, [MarshalAs(UnmanagedType.Struct)] object Args);

		[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
		[DispId(9)]
		public extern virtual sbyte UnsetChild([MarshalAs(UnmanagedType.BStr)] string Parent, [MarshalAs(UnmanagedType.Struct)] object Child, [ComAliasName("BelreVo.Interop.WelleDor.ChildFlags")] ChildFlags Flags);

		/// <summary>
		/// Name sits between Parent and Child, so the argument order differs from SetChild's and
		/// calls cannot simply add a parameter at the end.
		/// </summary>
		[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
		[DispId(10)]
		public extern virtual sbyte SetNamedChild([MarshalAs(UnmanagedType.BStr)] string Parent, [MarshalAs(UnmanagedType.BStr)] string Name, [MarshalAs(UnmanagedType.Struct)] object Child, [ComAliasName("BelreVo.Interop.WelleDor.ChildFlags")] ChildFlags Flags);

		/// <summary>
		/// Dispatch ID 11 is skipped between SetNamedChild and UnsetNamedChild; keep the gap,
		/// because each ID must equal the control's own.
		/// </summary>
		[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
		[DispId(12)]
		public extern virtual sbyte UnsetNamedChild([MarshalAs(UnmanagedType.BStr)] string Parent, [MarshalAs(UnmanagedType.BStr)] string Name, [MarshalAs(UnmanagedType.Struct)] object Child, [ComAliasName("BelreVo.Interop.WelleDor.ChildFlags")] ChildFlags Flags);

		/// <summary>
		/// Same arguments as SetAttribute, with an int Index inserted after Flags; no range check
		/// happens on the managed side, so an out-of-range Index is reported only by the control.
		/// </summary>
		[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
		[DispId(13)]
		public extern virtual sbyte SetSubAttribute([MarshalAs(UnmanagedType.BStr)] string Object, [ComAliasName("BelreVo.Interop.WelleDor.SetFlags")] SetFlags Flags, int Index, [MarshalAs(UnmanagedType.BStr)] string Attribute, [MarshalAs(UnmanagedType.Struct)] object Value);

		/// <summary>
		/// Index takes the same position as in SetSubAttribute, so a get call reuses a set call's
		/// first four arguments without Value.
		/// </summary>
		[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
		[DispId(14)]
		[return: MarshalAs(UnmanagedType.Struct)]
		public extern virtual object GetSubAttribute([MarshalAs(UnmanagedType.BStr)] string Object, [ComAliasName("BelreVo.Interop.WelleDor.GetFlags")] GetFlags Flags, int Index, [MarshalAs(UnmanagedType.BStr)] string Attribute);

		/// <summary>
		/// This is the other reserved negative ID; the call takes no arguments and returns nothing.
		/// </summary>
		[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
		[DispId(-552)]
		public extern virtual void AboutBox();

		/// <summary>
		/// Explicit IWelleDor members are declared without PreserveSig, so a failing HRESULT
		/// through this interface raises an exception where the public method would return a
		/// status.
		/// </summary>
		[MethodImpl(MethodImplOptions.InternalCall)]
		extern void IWelleDor.ClearAll();

		/// <summary>
		/// Explicit members can be reached only through a cast to IWelleDor, which makes the
		/// runtime query the COM object for that interface before calling.
		/// </summary>
		[MethodImpl(MethodImplOptions.InternalCall)]
		extern void IWelleDor.Refresh();

		/// <summary>
		/// [In] marks each argument as copied to the control only, so nothing is written back into
		/// the caller's variables after the call.
		/// </summary>
		[MethodImpl(MethodImplOptions.InternalCall)]
		extern int IWelleDor.AddObject([In] [MarshalAs(UnmanagedType.BStr)] string Name, [In] [ComAliasName("BelreVo.Interop.WelleDor.ObjectType")] ObjectType ObType, [In] [ComAliasName("BelreVo.Interop.WelleDor.AddFlags")] AddFlags Flags, [In] [MarshalAs(UnmanagedType.BStr)] string Label, [In] [MarshalAs(UnmanagedType.Struct)] object Data);

		[MethodImpl(MethodImplOptions.InternalCall)]
		extern int IWelleDor.DeleteObject([In] [MarshalAs(UnmanagedType.BStr)] string Name, [In] [ComAliasName("BelreVo.Interop.WelleDor.DeleteFlags")] DeleteFlags Flags);

		[MethodImpl(MethodImplOptions.InternalCall)]
		extern int IWelleDor.SetAttribute([In] [MarshalAs(UnmanagedType.BStr)] string Object, [In] [ComAliasName("BelreVo.Interop.WelleDor.SetFlags")] SetFlags Flags, [In] [MarshalAs(UnmanagedType.BStr)] string Attribute, [In] [MarshalAs(UnmanagedType.Struct)] object Value);

		[MethodImpl(MethodImplOptions.InternalCall)]
		extern int IWelleDor.SetChild([In] [MarshalAs(UnmanagedType.BStr)] string Parent, [In] [MarshalAs(UnmanagedType.Struct)] object Child, [In] [ComAliasName("BelreVo.Interop.WelleDor.ChildFlags")] ChildFlags Flags);

		[MethodImpl(MethodImplOptions.InternalCall)]
		extern int IWelleDor.ClearObject([In] [MarshalAs(UnmanagedType.BStr)] string Name, [In] [ComAliasName("BelreVo.Interop.WelleDor.ClearFlags")] ClearFlags Flags);

		/// <summary>
		/// The result is still marshalled as a VARIANT, as in the public GetAttribute, so both
		/// paths return the same kinds of managed objects.
		/// </summary>
		[MethodImpl(MethodImplOptions.InternalCall)]
		[return: MarshalAs(UnmanagedType.Struct)]
		extern object IWelleDor.GetAttribute([In] [MarshalAs(UnmanagedType.BStr)] string Object, [In] [ComAliasName("BelreVo.Interop.WelleDor.GetFlags")] GetFlags Flags, [In] [MarshalAs(UnmanagedType.BStr)] string Attribute);

		[MethodImpl(MethodImplOptions.InternalCall)]
		[return: MarshalAs(UnmanagedType.Struct)]
		extern object IWelleDor.ObjectAction([In] [MarshalAs(UnmanagedType.BStr)] string Object, [In] [ComAliasName("BelreVo.Interop.WelleDor.ActionFlags")] ActionFlags Flags, [In] [MarshalAs(UnmanagedType.BStr)] string Action, [In] [MarshalAs(UnmanagedType.Struct)] object Args);

		/// <summary>
		/// This is the last IWelleDor member, since that interface has neither SetNamedChild nor
		/// UnsetNamedChild.
		/// </summary>
		[MethodImpl(MethodImplOptions.InternalCall)]
		extern int IWelleDor.UnsetChild([In] [MarshalAs(UnmanagedType.BStr)] string Parent, [In] [MarshalAs(UnmanagedType.Struct)] object Child, [In] [ComAliasName("BelreVo.Interop.WelleDor.ChildFlags")] ChildFlags Flags);

		/// <summary>
		/// IWelleDor2 repeats every IWelleDor member in the same order before adding the
		/// named-child calls, and that order has to be kept to match the vtable layout.
		/// </summary>
		[MethodImpl(MethodImplOptions.InternalCall)]
		extern void IWelleDor2.ClearAll();

		/// <summary>
		/// Because IWelleDor2 repeats IWelleDor's names and signatures, explicit implementation is
		/// the only way one class can declare both sets.
		/// </summary>
		[MethodImpl(MethodImplOptions.InternalCall)]
		extern void IWelleDor2.Refresh();

		/// <summary>
		/// Keep these parameter types and [In] markings in step with IWelleDor.AddObject, so that
		/// switching a caller between the two interfaces changes nothing but the cast.
		/// </summary>
		[MethodImpl(MethodImplOptions.InternalCall)]
		extern int IWelleDor2.AddObject([In] [MarshalAs(UnmanagedType.BStr)] string Name, [In] [ComAliasName("BelreVo.Interop.WelleDor.ObjectType")] ObjectType ObType, [In] [ComAliasName("BelreVo.Interop.WelleDor.AddFlags")] AddFlags Flags, [In] [MarshalAs(UnmanagedType.BStr)] string Label, [In] [MarshalAs(UnmanagedType.Struct)] object Data);

		[MethodImpl(MethodImplOptions.InternalCall)]
		extern int IWelleDor2.DeleteObject([In] [MarshalAs(UnmanagedType.BStr)] string Name, [In] [ComAliasName("BelreVo.Interop.WelleDor.DeleteFlags")] DeleteFlags Flags);

		[MethodImpl(MethodImplOptions.InternalCall)]
		extern int IWelleDor2.SetAttribute([In] [MarshalAs(UnmanagedType.BStr)] string Object, [In] [ComAliasName("BelreVo.Interop.WelleDor.SetFlags")] SetFlags Flags, [In] [MarshalAs(UnmanagedType.BStr)] string Attribute, [In] [MarshalAs(UnmanagedType.Struct)] object Value);

		[MethodImpl(MethodImplOptions.InternalCall)]
		extern int IWelleDor2.SetChild([In] [MarshalAs(UnmanagedType.BStr)] string Parent, [In] [MarshalAs(UnmanagedType.Struct)] object Child, [In] [ComAliasName("BelreVo.Interop.WelleDor.ChildFlags")] ChildFlags Flags);

		[MethodImpl(MethodImplOptions.InternalCall)]
		extern int IWelleDor2.ClearObject([In] [MarshalAs(UnmanagedType.BStr)] string Name, [In] [ComAliasName("BelreVo.Interop.WelleDor.ClearFlags")] ClearFlags Flags);

		/// <summary>
		/// This behaves like IWelleDor.GetAttribute, returning a VARIANT as object that callers
		/// must cast and null-check.
		/// </summary>
		[MethodImpl(MethodImplOptions.InternalCall)]
		[return: MarshalAs(UnmanagedType.Struct)]
		extern object IWelleDor2.GetAttribute([In] [MarshalAs(UnmanagedType.BStr)] string Object, [In] [ComAliasName("BelreVo.Interop.WelleDor.GetFlags")] GetFlags Flags, [In] [MarshalAs(UnmanagedType.BStr)] string Attribute);

		[MethodImpl(MethodImplOptions.InternalCall)]
		[return: MarshalAs(UnmanagedType.Struct)]
		extern object IWelleDor2.ObjectAction([In] [MarshalAs(UnmanagedType.BStr)] string Object, [In] [ComAliasName("BelreVo.Interop.WelleDor.ActionFlags")] ActionFlags Flags, [In] [MarshalAs(UnmanagedType.BStr)] string Action, [In] [MarshalAs(UnmanagedType.Struct)] object Args);

		[MethodImpl(MethodImplOptions.InternalCall)]
		extern int IWelleDor2.UnsetChild([In] [MarshalAs(UnmanagedType.BStr)] string Parent, [In] [MarshalAs(UnmanagedType.Struct)] object Child, [In] [ComAliasName("BelreVo.Interop.WelleDor.ChildFlags")] ChildFlags Flags);

		/// <summary>
		/// SetNamedChild and UnsetNamedChild exist only on IWelleDor2 among the vtable interfaces,
		/// so a caller holding just IWelleDor cannot reach them.
		/// </summary>
		[MethodImpl(MethodImplOptions.InternalCall)]
		extern int IWelleDor2.SetNamedChild([In] [MarshalAs(UnmanagedType.BStr)] string Parent, [In] [MarshalAs(UnmanagedType.BStr)] string Name, [In] [MarshalAs(UnmanagedType.Struct)] object Child, [In] [ComAliasName("BelreVo.Interop.WelleDor.ChildFlags")] ChildFlags Flags);

		/// <summary>
		/// This is the final IWelleDor2 member; any new member belongs after it, because inserting
		/// one earlier would shift the slots of those that follow.
		/// </summary>
		[MethodImpl(MethodImplOptions.InternalCall)]
		extern int IWelleDor2.UnsetNamedChild([In] [MarshalAs(UnmanagedType.BStr)] string Parent, [In] [MarshalAs(UnmanagedType.BStr)] string Name, [In] [MarshalAs(UnmanagedType.Struct)] object Child, [In] [ComAliasName("BelreVo.Interop.WelleDor.ChildFlags")] ChildFlags Flags);
	}
}
