/*
 * Lets managed code stand in for native OLE host interfaces. Each interface is COM-visible and
 * IUnknown-based, so a managed implementation can be handed to the control as an interface
 * pointer. Each struct is laid out sequentially to match the native record it mirrors. PreserveSig
 * members return the HRESULT as an int instead of throwing, so an implementation chooses its
 * result code for each call.
 */
using System;
using System.Runtime.InteropServices;
using System.Runtime.InteropServices.ComTypes;

namespace BelreVo.SDM.Lib.Models
{
    // The OLE host interfaces through which the HTML viewer (HtmlViewer) hosts the browser control:
    // its client site, its UI handler and its command target, with the structures they pass.
    // Members are those the viewer implements or calls.

    [StructLayout(LayoutKind.Sequential)]
    public struct TagPoint
    {
        public int X;
        public int Y;
    }

    [StructLayout(LayoutKind.Sequential)]
    public struct TagMsg
    {
        /// <summary>
        /// Fields follow the native message order. Pt is embedded inline, not by reference, so
        /// TagPoint's two ints sit directly after Time.
        /// </summary>
        public IntPtr Hwnd;
        public uint Message;
        public IntPtr WParam;
        public IntPtr LParam;
        public uint Time;
        public TagPoint Pt;
    }

    [StructLayout(LayoutKind.Sequential)]
    public struct TagOlecmd
    {
        public uint CmdID;
        public uint CmdF;
    }

    [StructLayout(LayoutKind.Sequential)]
    public struct Dochostuiinfo
    {
        /// <summary>
        /// pchHostCss and pchHostNS are LPWStr pointers, so the struct is not blittable and goes
        /// through the marshaler when GetHostInfo's ref argument crosses.
        /// </summary>
        public uint cbSize;
        public uint dwFlags;
        public uint dwDoubleClick;
        [MarshalAs(UnmanagedType.LPWStr)] public string pchHostCss;
        [MarshalAs(UnmanagedType.LPWStr)] public string pchHostNS;
    }

    /// <summary>
    /// These interfaces declare no members, so they serve only as typed parameters for the
    /// interfaces below, and no call can be made through them.
    /// </summary>
    [ComVisible(true), Guid("D7AE7054-C3C6-4CBC-8CE4-76CE448D8807"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    public interface IOleContainer
    {
    }

    [ComVisible(true), Guid("51102C85-8837-41D0-8F2E-1C10650EE3D3"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    public interface IOleInPlaceUIWindow
    {
    }

    [ComVisible(true), Guid("D219255E-7C4B-4436-AF56-91A93742D45F"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    public interface IOleInPlaceFrame : IOleInPlaceUIWindow
    {
    }

    [ComVisible(true), Guid("EF0B592D-C8BD-42CB-9C73-73B152C494DF"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    public interface IOleInPlaceActiveObject
    {
    }

    [ComVisible(true), Guid("838F2D4B-D423-4CA0-AB4E-B565568AEDCF"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    public interface IDropTarget
    {
    }

    /// <summary>
    /// In an IUnknown-based interface, declaration order sets each method's vtable slot, so these
    /// six methods must stay in this order.
    /// </summary>
    [ComVisible(true), Guid("BA084687-F01B-4E24-8C20-F44EAC0A22F8"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    public interface IOleClientSite
    {
        [PreserveSig] int SaveObject();
        [PreserveSig] int GetMoniker(uint dwAssign, uint dwWhichMoniker, out IMoniker ppmk);
        [PreserveSig] int GetContainer(out IOleContainer ppContainer);
        [PreserveSig] int ShowObject();
        [PreserveSig] int OnShowWindow(bool fShow);
        [PreserveSig] int RequestNewObjectLayout();
    }

    [ComVisible(true), Guid("0F8C878A-0489-456E-9B65-83D7845449F5"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    public interface IOleObject
    {
        [PreserveSig] int SetClientSite(IOleClientSite pClientSite);
        [PreserveSig] int SetHostNames([MarshalAs(UnmanagedType.LPWStr)] string szContainerApp, [MarshalAs(UnmanagedType.LPWStr)] string szContainerObj);
    }

    [ComVisible(true), Guid("7F941364-813D-4098-B889-992E64007574"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    public interface IOleCommandTarget
    {
        /// <summary>
        /// prgCmds is passed by reference, so a CmdF value the implementation writes returns to the
        /// caller. pguidCmdGroup is a raw pointer that may be null, so an implementation must check
        /// it before reading the GUID, for example to compare it with
        /// Import.ClsidCgidDocHostCommandHandler.
        /// </summary>
        [PreserveSig] int QueryStatus(IntPtr pguidCmdGroup, uint cCmds, ref TagOlecmd prgCmds, IntPtr pCmdText);
        /// <summary>
        /// pvaIn and pvaOut are raw VARIANT pointers left to the implementation to read or fill,
        /// and either may be null.
        /// </summary>
        [PreserveSig] int Exec(IntPtr pguidCmdGroup, uint nCmdId, uint nCmdexecopt, IntPtr pvaIn, IntPtr pvaOut);
    }

    [ComVisible(true), Guid("E487C53A-72B7-459E-A105-60C1692C4C86"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    public interface IDocHostUIHandler
    {
        /// <summary>
        /// The fifteen methods fill the vtable in declaration order, and the browser calls them by
        /// slot, so removing or moving any member shifts every later call to the wrong method.
        /// </summary>
        [PreserveSig] int ShowContextMenu(uint dwId, ref TagPoint pt, [MarshalAs(UnmanagedType.IUnknown)] object pcmdtReserved, [MarshalAs(UnmanagedType.IDispatch)] object pdispReserved);
        [PreserveSig] int GetHostInfo(ref Dochostuiinfo info);
        [PreserveSig] int ShowUI(int dwId, IOleInPlaceActiveObject activeObject, IOleCommandTarget commandTarget, IOleInPlaceFrame frame, IOleInPlaceUIWindow doc);
        [PreserveSig] int HideUI();
        [PreserveSig] int UpdateUI();
        [PreserveSig] int EnableModeless(bool fEnable);
        [PreserveSig] int OnDocWindowActivate(bool fActivate);
        [PreserveSig] int OnFrameWindowActivate(bool fActivate);
        [PreserveSig] int ResizeBorder(ref TagRect rect, IOleInPlaceUIWindow doc, bool fFrameWindow);
        /// <summary>
        /// msg and group are passed by reference to native storage. The int returned tells the
        /// browser whether the host handled the key.
        /// </summary>
        [PreserveSig] int TranslateAccelerator(ref TagMsg msg, ref Guid group, uint nCmdId);
        [PreserveSig] int GetOptionKeyPath([MarshalAs(UnmanagedType.LPWStr)] out string pbstrKey, uint dw);
        [PreserveSig] int GetDropTarget([In, MarshalAs(UnmanagedType.Interface)] IDropTarget pDropTarget, [MarshalAs(UnmanagedType.Interface)] out IDropTarget ppDropTarget);
        [PreserveSig] int GetExternal([MarshalAs(UnmanagedType.IDispatch)] out object ppDispatch);
        [PreserveSig] int TranslateUrl(uint dwTranslate, [MarshalAs(UnmanagedType.LPWStr)] string strUrlIn, [MarshalAs(UnmanagedType.LPWStr)] out string pstrUrlOut);
        [PreserveSig] int FilterDataObject(IDataObject pDo, out IDataObject ppDoRet);
    }
}
