/*
 * Imports the OLE IOleWindow interface by its standard IID. GetWindow returns a window handle, and
 * ContextSensitiveHelp toggles help mode. The order of the methods must stay as it is, because COM
 * calls them by slot.
 */
using System;
using System.Runtime.InteropServices;

namespace BelreVo.Utilities.Office
{
    [ComImport, InterfaceType(ComInterfaceType.InterfaceIsIUnknown), Guid("00000114-0000-0000-C000-000000000046")]
    public interface IOleWindow
    {
        void GetWindow(out IntPtr phwnd);
        void ContextSensitiveHelp([In] bool enterMode);
    }
}
