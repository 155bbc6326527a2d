/*
 * Declares a COM class that managed code can create with new, reaching the COM object registered
 * under the Guid attribute's CLSID. The runtime routes each call on the class's two callback
 * methods to that object. One method reports success with a value and the other reports an error
 * message.
 */
namespace BelreVo.Interop.Browser
{
    #pragma warning disable 1591, 0028, 0618

    /// <summary>
    /// BelreVo.Interop.Browser.returnValueCallbackClass COM Class
    /// (CoClass of returnValueCallback Interface)
    /// </summary>
    [System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)]
    [System.Runtime.InteropServices.ComImport()]
    [System.Runtime.InteropServices.Guid("3F018788-E279-46D2-B2CC-D6D3FD7EBEB6")]
    [System.Runtime.InteropServices.TypeLibType(System.Runtime.InteropServices.TypeLibTypeFlags.FCanCreate)]
    public class returnValueCallbackClass : IReturnValueCallback, returnValueCallback
    {
        
        /// <summary>
        /// InternalCall with extern means the runtime forwards the call to the COM object.
        /// UnmanagedType.Struct passes the argument as a VARIANT, so any value a VARIANT can hold
        /// may arrive here.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        public virtual extern void OnSuccess([System.Runtime.InteropServices.In()] [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Struct)] object argument);
        
        /// <summary>
        /// The error text crosses the COM boundary as a BSTR.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        public virtual extern void OnError([System.Runtime.InteropServices.In()] [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)] string error);
    }
}
