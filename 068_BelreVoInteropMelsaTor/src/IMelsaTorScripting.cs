/*
 * Declares a COM interface, bound by vtable position, that extends IMelsaTorComponent2 and serves
 * as the base of the IMelsaTorComponent3 chain. Its members run from Poke through
 * OnExportToScript. The later revisions repeat them in this same order and add slots only after
 * the last one. The runtime-callable wrapper implements each member, forwarding the call and
 * converting strings, arrays and VARIANTs on the way.
 */
namespace BelreVo.Interop.MelsaTor
{
    using System;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;

    [InterfaceType(ComInterfaceType.InterfaceIsIUnknown), TypeLibType(TypeLibTypeFlags.FOleAutomation), Guid("486D0826-27CB-4F15-BEBE-E2E198CA06B8"), ComImport]
    public interface IMelsaTorScripting : IMelsaTorComponent2
    {
        [MethodImpl(MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.Struct)]
        object Poke([In, MarshalAs(UnmanagedType.BStr)] string msg);
        [DispId(0x60010001)]
        IMelsaTorController MelsaTorController { [MethodImpl(MethodImplOptions.InternalCall)] [param: In, MarshalAs(UnmanagedType.Interface)] set; }
        [MethodImpl(MethodImplOptions.InternalCall)]
        void UpdateSymbol([In, MarshalAs(UnmanagedType.BStr)] string symbol);
        [MethodImpl(MethodImplOptions.InternalCall)]
        bool CanClose([In] bool hostSavePending);
        [MethodImpl(MethodImplOptions.InternalCall)]
        void UpdateSymbols([In, MarshalAs(UnmanagedType.SafeArray, SafeArraySubType=VarEnum.VT_BSTR)] Array symbols);
        [IndexerName("Property"), DispId(0x60010005)]
        object this[[In] ComponentProperties_t prop] { [MethodImpl(MethodImplOptions.InternalCall)] [param: In, MarshalAs(UnmanagedType.Struct)] set; }
        [MethodImpl(MethodImplOptions.InternalCall)]
        void Print();
        [MethodImpl(MethodImplOptions.InternalCall)]
        void Download();
        /// <summary>
        /// The message and window handle are unsigned 32-bit values, and the cursor coordinates are
        /// signed 32-bit integers.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        void NotifyActivate([In] bool activated, [In] uint message, [In] uint hwnd, [In] int cursorX, [In] int cursorY);
        [MethodImpl(MethodImplOptions.InternalCall)]
        void Zoom([In] ZoomAction_t action);
        [MethodImpl(MethodImplOptions.InternalCall)]
        void RefreshData();
        [MethodImpl(MethodImplOptions.InternalCall)]
        void UpdateProperties([In, MarshalAs(UnmanagedType.Interface)] IArgsMap props);
        /// <summary>
        /// Set-only, like MelsaTorController; the host hands over an IArgsMap as an interface
        /// pointer.
        /// </summary>
        [DispId(0x6001000C)]
        IArgsMap PropertyBag { [MethodImpl(MethodImplOptions.InternalCall)] [param: In, MarshalAs(UnmanagedType.Interface)] set; }
        [MethodImpl(MethodImplOptions.InternalCall)]
        void Save();
        [MethodImpl(MethodImplOptions.InternalCall)]
        void OpenOptionsDialog();
        [MethodImpl(MethodImplOptions.InternalCall)]
        void OpenSelectedDocument();
        [MethodImpl(MethodImplOptions.InternalCall)]
        void SetActivePortfolios([In, MarshalAs(UnmanagedType.SafeArray, SafeArraySubType=VarEnum.VT_VARIANT)] Array portfolioNames);
        /// <summary>
        /// The returned SAFEARRAY of BSTR becomes a managed Array whose elements are strings.
        /// </summary>
        [return: MarshalAs(UnmanagedType.SafeArray, SafeArraySubType=VarEnum.VT_BSTR)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        Array EnumScriptActions();
        /// <summary>
        /// Three arguments are converted to BSTRs and args is passed as an IArgsMap interface
        /// pointer; a null string goes across as a null BSTR.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        void RunScriptAction([In, MarshalAs(UnmanagedType.BStr)] string actionType, [In, MarshalAs(UnmanagedType.Interface)] IArgsMap args, [In, MarshalAs(UnmanagedType.BStr)] string ticker, [In, MarshalAs(UnmanagedType.BStr)] string file);
        [MethodImpl(MethodImplOptions.InternalCall)]
        void OnExportToScript([In, MarshalAs(UnmanagedType.Interface)] IArgsMap args);
    }
}
