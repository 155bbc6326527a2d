/*
 * Declares the dispatch-only interface the COM selection object calls back on, identifying each of
 * its six notifications by DispId 1 to 6. _ISelectionAPIEvents_SinkHelper implements it to receive
 * them.
 */
namespace BelreVo.Interop.MidaTia {
	using System.Runtime.CompilerServices;
	using System.Runtime.InteropServices;
	
	
	[ComImport()]
	[global::System.Runtime.InteropServices.GuidAttribute("FF8EDC51-4340-4032-AB83-A49A5D1B47D4")]
	[global::System.Runtime.InteropServices.InterfaceTypeAttribute(global::System.Runtime.InteropServices.ComInterfaceType.InterfaceIsIDispatch)]
	[global::System.Runtime.InteropServices.TypeLibTypeAttribute(global::System.Runtime.InteropServices.TypeLibTypeFlags.FDispatchable)]
	public interface _ISelectionAPIEvents {
		
		/// <summary>
		/// The four parameterless events only signal that a change happened and carry no data.
		/// </summary>
		[MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
		[DispId(1)]
		void ChangedValues();
		
		[MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
		[DispId(2)]
		void ChangedSelections();
		
		/// <summary>
		/// RemovedValues and RemovedSelections are the only events that carry data: one VARIANT
		/// passed into the sink, despite the varOut name.
		/// </summary>
		[MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
		[DispId(3)]
		void RemovedValues([MarshalAs(UnmanagedType.Struct)] object varOut);
		
		[MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
		[DispId(4)]
		void RemovedSelections([MarshalAs(UnmanagedType.Struct)] object varOut);
		
		[MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
		[DispId(5)]
		void ClearedAllValues();
		
		[MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
		[DispId(6)]
		void ClearedAllSelections();
	}
}
