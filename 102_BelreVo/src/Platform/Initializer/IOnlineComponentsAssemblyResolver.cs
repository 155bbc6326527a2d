/*
 * Exposes the resolver's Install entry point to COM through an IUnknown-based interface with a
 * fixed id.
 */
using System;
using System.Runtime.InteropServices;


namespace BelreVo.Platform.Initializer
{
    [ComVisible(true)]
    [Guid("018DEB22-B770-4a75-B147-803005AB5D45")]
    [InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    public interface IOnlineComponentsAssemblyResolver
    {
        void Install();
    }
}
