namespace BelreVo.Platform.Presentation
{
    using System;
    using System.Diagnostics.CodeAnalysis;	
	using System.Runtime.InteropServices;
	using System.Security;

	// We use the private subtype to declare the DLLImports, and then the 
	// SafeNativeMethods classes expose versions of these DLLImports which stop 
	// stack walks


	// The reason the SuppressUnmanagedCodeSecurityAttribute is applied to the private class
	// is because we don't want to incur the perf hit of doing an unmanaged code check on every call
	// to GetCapture (it gets called a lot).  Let the caller assert the unmanaged code permission.
	internal class SafeNativeMethods
	{
		[SuppressMessage("Microsoft.Security", "CA2118:ReviewSuppressUnmanagedCodeSecurityUsage", Justification = "This is a back port of the Suppress call to the framework. and the framework has not been audited")]
		[SecurityCritical, SuppressUnmanagedCodeSecurity]
		private class SafeNativeMethodsPrivate
		{
			/// <summary>
			/// Returns the handle of the window that holds mouse capture on the calling thread, or
			/// zero when none does.
			/// </summary>
			[DllImport("user32.dll", ExactSpelling=true, CharSet=CharSet.Auto)]
			public static extern IntPtr GetCapture();
		}

		// Exposed to outside world...
		[SecurityCritical, SecuritySafeCritical]
		public static IntPtr GetCapture()
		{
			// The only public entry point; the caller asserts unmanaged code permission because
			// the inner class skips that check on each call.
			return SafeNativeMethodsPrivate.GetCapture();
		}
	}
}
