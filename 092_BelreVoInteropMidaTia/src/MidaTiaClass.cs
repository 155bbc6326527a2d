/*
 * Describes the creatable COM class behind IMidaTia; because it is ComImport with a Guid, new
 * MidaTiaClass() asks COM to create the object with that class ID. ClassInterfaceType.None means
 * no extra class interface is produced, so the object is used only through the interfaces it
 * lists. ComSourceInterfaces names _ISelectionAPIEvents, which _ISelectionAPIEvents_SinkHelper
 * implements, as the interface the object fires its events on. Each member is extern with a body
 * supplied by the runtime, so every call is forwarded to the COM object.
 */
namespace BelreVo.Interop.MidaTia {
	using System.Runtime.CompilerServices;
	using System.Runtime.InteropServices;
	
	
	[global::System.Runtime.InteropServices.ComSourceInterfacesAttribute("BelreVo.Interop.MidaTia._ISelectionAPIEvents\0\0")]
	[global::System.Runtime.InteropServices.ClassInterfaceAttribute(global::System.Runtime.InteropServices.ClassInterfaceType.None)]
	[global::System.Runtime.InteropServices.GuidAttribute("A8ACD85D-8BBA-4E3C-98AC-3E769B7CAB31")]
	[global::System.Runtime.InteropServices.TypeLibTypeAttribute(global::System.Runtime.InteropServices.TypeLibTypeFlags.FCanCreate)]
	[ComImport()]
	public partial class MidaTiaClass : IMidaTia, MidaTia, _ISelectionAPIEvents_Event {
		
		/// <summary>
		/// Every member is implemented by the COM object and dispatched by the runtime. The DispIds
		/// must match those in IMidaTia, since the class exposes that interface.
		/// </summary>
		[MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
		[DispId(1610743808)]
		public virtual extern void Reset();
		
		/// <summary>
		/// GetCurrentValues and GetAllValues take no input and return a single VARIANT. It is
		/// converted to an object whose runtime type depends on what the COM side stored.
		/// </summary>
		[MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
		[DispId(1610743809)]
		public virtual extern void GetCurrentValues([MarshalAs(UnmanagedType.Struct)] out object varOut);
		
		[MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
		[DispId(1610743810)]
		public virtual extern void GetAllValues([MarshalAs(UnmanagedType.Struct)] out object varOut);
		
		/// <summary>
		/// GetValues and RunCommand are the only members that both send one VARIANT in and get one
		/// back.
		/// </summary>
		[MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
		[DispId(1610743811)]
		public virtual extern void GetValues([MarshalAs(UnmanagedType.Struct)] [In()] object varIn, [MarshalAs(UnmanagedType.Struct)] out object varOut);
		
		[MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
		[DispId(1610743812)]
		public virtual extern void AddValues([MarshalAs(UnmanagedType.Struct)] [In()] object varIn);
		
		[MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
		[DispId(1610743813)]
		public virtual extern void SetValues([MarshalAs(UnmanagedType.Struct)] [In()] object varIn);
		
		/// <summary>
		/// The removal, sort and selection members each marshal their single input as a VARIANT,
		/// and a null argument is sent as an empty VARIANT.
		/// </summary>
		[MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
		[DispId(1610743814)]
		public virtual extern void RemoveValues([MarshalAs(UnmanagedType.Struct)] [In()] object varIn);
		
		[MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
		[DispId(1610743815)]
		public virtual extern void RemoveValuesBySelectionIndices([MarshalAs(UnmanagedType.Struct)] [In()] object varIn);
		
		[MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
		[DispId(1610743816)]
		public virtual extern void SortValues([MarshalAs(UnmanagedType.Struct)] [In()] object varIn);
		
		/// <summary>
		/// ClearAllValues, ClearAllSelections and Reset take no arguments, so only the call itself
		/// crosses to the COM object.
		/// </summary>
		[MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
		[DispId(1610743817)]
		public virtual extern void ClearAllValues();
		
		[MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
		[DispId(1610743818)]
		public virtual extern void GetCurrentSelectionIndices([MarshalAs(UnmanagedType.Struct)] out object varOut);
		
		[MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
		[DispId(1610743819)]
		public virtual extern void SetSelections([MarshalAs(UnmanagedType.Struct)] [In()] object varIn);
		
		[MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
		[DispId(1610743820)]
		public virtual extern void RemoveSelections([MarshalAs(UnmanagedType.Struct)] [In()] object varIn);
		
		[MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
		[DispId(1610743821)]
		public virtual extern void ClearAllSelections();
		
		/// <summary>
		/// SetArgs is the one input member whose parameter is named args rather than varIn; it is
		/// marshalled the same way.
		/// </summary>
		[MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
		[DispId(1610743822)]
		public virtual extern void SetArgs([MarshalAs(UnmanagedType.Struct)] [In()] object args);
		
		/// <summary>
		/// RunCommand holds the last DispId, 1610743823, fifteen above Reset's. Keeping this list
		/// aligned with IMidaTia is what lets both types dispatch to the same COM method.
		/// </summary>
		[MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
		[DispId(1610743823)]
		public virtual extern void RunCommand([MarshalAs(UnmanagedType.Struct)] [In()] object varInput, [MarshalAs(UnmanagedType.Struct)] out object varOutput);
	}
}
