/*
 * Declares the dual, non-extensible COM interface through which managed code calls the selection
 * object, with all sixteen members implemented by the COM object rather than by managed code.
 * Every value crosses the boundary as a VARIANT, so each parameter is a plain object whose actual
 * type is set at run time. MidaTiaClass repeats each member with the same DispId, so callers can
 * reach the object either through this interface or through that class.
 */
namespace BelreVo.Interop.MidaTia {
	using System.Runtime.CompilerServices;
	using System.Runtime.InteropServices;
	
	
	/// <summary>
	/// ComImport with the Guid binds this declaration to an existing COM interface ID. Because a
	/// dual interface is also called by vtable slot, the member order here must match the COM
	/// object's order.
	/// </summary>
	[ComImport()]
	[global::System.Runtime.InteropServices.GuidAttribute("EC2A37EE-B0A1-4E9A-85BF-25904334D669")]
	[global::System.Runtime.InteropServices.TypeLibTypeAttribute(global::System.Runtime.InteropServices.TypeLibTypeFlags.FDual | global::System.Runtime.InteropServices.TypeLibTypeFlags.FNonExtensible | global::System.Runtime.InteropServices.TypeLibTypeFlags.FDispatchable)]
	public interface IMidaTia {
		
		/// <summary>
		/// The DispIds run consecutively, one per member in declaration order, from 1610743808 for
		/// Reset to 1610743823 for RunCommand. Late-bound callers use these numbers instead of the
		/// names.
		/// </summary>
		[MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
		[DispId(1610743808)]
		void Reset();
		
		/// <summary>
		/// Out parameters marked UnmanagedType.Struct receive a VARIANT that the marshaller turns
		/// into a managed object, so callers must cast the result to whatever type the COM object
		/// stored.
		/// </summary>
		[MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
		[DispId(1610743809)]
		void GetCurrentValues([MarshalAs(UnmanagedType.Struct)] out object varOut);
		
		[MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
		[DispId(1610743810)]
		void GetAllValues([MarshalAs(UnmanagedType.Struct)] out object varOut);
		
		[MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
		[DispId(1610743811)]
		void GetValues([MarshalAs(UnmanagedType.Struct)] [In()] object varIn, [MarshalAs(UnmanagedType.Struct)] out object varOut);
		
		[MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
		[DispId(1610743812)]
		void AddValues([MarshalAs(UnmanagedType.Struct)] [In()] object varIn);
		
		[MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
		[DispId(1610743813)]
		void SetValues([MarshalAs(UnmanagedType.Struct)] [In()] object varIn);
		
		[MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
		[DispId(1610743814)]
		void RemoveValues([MarshalAs(UnmanagedType.Struct)] [In()] object varIn);
		
		[MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
		[DispId(1610743815)]
		void RemoveValuesBySelectionIndices([MarshalAs(UnmanagedType.Struct)] [In()] object varIn);
		
		[MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
		[DispId(1610743816)]
		void SortValues([MarshalAs(UnmanagedType.Struct)] [In()] object varIn);
		
		[MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
		[DispId(1610743817)]
		void ClearAllValues();
		
		[MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
		[DispId(1610743818)]
		void GetCurrentSelectionIndices([MarshalAs(UnmanagedType.Struct)] out object varOut);
		
		[MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
		[DispId(1610743819)]
		void SetSelections([MarshalAs(UnmanagedType.Struct)] [In()] object varIn);
		
		[MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
		[DispId(1610743820)]
		void RemoveSelections([MarshalAs(UnmanagedType.Struct)] [In()] object varIn);
		
		[MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
		[DispId(1610743821)]
		void ClearAllSelections();
		
		[MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
		[DispId(1610743822)]
		void SetArgs([MarshalAs(UnmanagedType.Struct)] [In()] object args);
		
		[MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
		[DispId(1610743823)]
		void RunCommand([MarshalAs(UnmanagedType.Struct)] [In()] object varInput, [MarshalAs(UnmanagedType.Struct)] out object varOutput);
	}
}
