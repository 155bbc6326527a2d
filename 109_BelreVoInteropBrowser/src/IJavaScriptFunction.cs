/*
 * Declares an IUnknown-based COM interface for running a JavaScript function, either synchronously
 * with a VARIANT result or asynchronously.
 */
using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace BelreVo.Interop.Browser
{
    /// <summary>
    /// Provides the methods to execute the JavaScript function.
    /// </summary>
    [ComImport]
    [Guid(@"0AEB836F-F251-447D-A240-6E964C38D67A")]
    [InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    public interface IJavaScriptFunction
    {
        /// <summary>
        /// The arguments go as a SAFEARRAY of VARIANT, and the result comes back as a VARIANT.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.Struct)]
        object Execute([In] [MarshalAs(UnmanagedType.SafeArray, SafeArraySubType=VarEnum.VT_VARIANT)] Array arguments);
        /// <summary>
        /// AsyncExecute returns no result to the caller.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        void AsyncExecute([In] [MarshalAs(UnmanagedType.SafeArray, SafeArraySubType=VarEnum.VT_VARIANT)] Array arguments);
        /// <summary>
        /// The callback object is marshaled as a VARIANT. Since the interface is IUnknown-based,
        /// the member order fixes the vtable slots.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        void AsyncExecuteWithReturnValue([In] [MarshalAs(UnmanagedType.SafeArray, SafeArraySubType=VarEnum.VT_VARIANT)] Array arguments, [In] [MarshalAs(UnmanagedType.Struct)] object returnValueCallback);
    }
}
