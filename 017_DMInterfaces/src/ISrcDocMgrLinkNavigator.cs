/*
 * Declares a GUID-tagged interface with two methods that take strings marshalled as COM BSTRs and
 * return a bool.
 */
using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace DMInterfaces
{
	/// <summary>
	/// Interface needed for working with Crystal Reports executables
	/// </summary>		
	[Guid("0F8DB32A-E1F5-4742-BD3F-7D7CCF1538C1")]
	public interface ISrcDocMgrLinkNavigator
	{
		/// <summary>
		/// InternalCall tells the runtime the body lives outside managed code; SendSource carries
		/// the same flag.
		/// </summary>
		[MethodImpl(MethodImplOptions.InternalCall)]
		[DispId(1)]
		bool NavigateSdmLink(
			[In, MarshalAs(UnmanagedType.BStr)] string url, 
			[In, MarshalAs(UnmanagedType.BStr)] string linkParameters);

		[MethodImpl(MethodImplOptions.InternalCall)]
		[DispId(2)]
		bool SendSource(
			[In, MarshalAs(UnmanagedType.BStr)] string newOperator, 
			[In] bool allTheWay,
			[In] bool IsContext);
    }
}
