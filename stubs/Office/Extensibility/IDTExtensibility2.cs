// Stands in for Office (Extensibility): what a COM add-in implements for Office to connect it. The host
// calls OnConnection when it loads the add-in and OnDisconnection when it unloads it.
using System;
using System.Runtime.InteropServices;

namespace Extensibility
{
    [ComImport, Guid("393A340A-A34F-468F-8452-AB023F980635"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    public interface IDTExtensibility2
    {
        void OnConnection([In, MarshalAs(UnmanagedType.IDispatch)] object Application, [In] ext_ConnectMode ConnectMode,
                          [In, MarshalAs(UnmanagedType.IDispatch)] object AddInInst, [In] ref Array custom);

        void OnDisconnection([In] ext_DisconnectMode RemoveMode, [In] ref Array custom);
        void OnAddInsUpdate([In] ref Array custom);
        void OnStartupComplete([In] ref Array custom);
        void OnBeginShutdown([In] ref Array custom);
    }
}
