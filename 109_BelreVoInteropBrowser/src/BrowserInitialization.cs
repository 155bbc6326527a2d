using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace BelreVo.Interop.Browser
{
    /// <summary>
    /// Provides a COM interface point for initializing the Browser C++ environment.
    /// </summary>
    [ComImport]
    [Guid(@"EC2E90EB-7E1F-4A25-A52C-BB9CD1913E41")]
    [InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    public interface IBrowserInit
    {
        /// <summary>
        /// Declared on an IUnknown-based interface, so the call goes through the vtable and this
        /// method's slot position is fixed; a failing HRESULT surfaces as an exception.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        void IsInitialized();
    }
    /// <summary>
    /// Provides a COM interface point for initializing the Browser C++ environment.
    /// </summary>
    [ComImport]
    [Guid(@"0C7DFF8C-1F6B-41FE-B31A-9CB08A3FB032")]
    [ClassInterface(ClassInterfaceType.None)]
    [TypeLibType(TypeLibTypeFlags.FCanCreate)]
    public class BrowserInitClass : IBrowserInit, BrowserInit
    {
        /// <summary>
        /// Shares IBrowserInit with BrowserLazyInitClass, so callers can reach either start-up path
        /// through one interface.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void IsInitialized();
    }
    /// <summary>
    /// Provides a COM interface point for initializing the Browser C++ environment.
    /// </summary>
    [ComImport]
    [Guid(@"1AFEE949-B803-4DC7-92E2-6B0D828C79DC")]
    [ClassInterface(ClassInterfaceType.None)]
    [TypeLibType(TypeLibTypeFlags.FCanCreate)]
    public class BrowserLazyInitClass : IBrowserInit, BrowserLazyInit
    {
        /// <summary>
        /// Same method as BrowserInitClass; only the CLSID differs, which selects the lazy start-up
        /// path.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void IsInitialized();
    }
}
