/*
 * Declares a further revision of the native component's COM interface, whose members are
 * dispatched by slot position through the runtime-callable wrapper. Every slot from
 * IMelsaTorComponent4 is restated in the same sequence. The method action is then appended at the
 * end; it takes two BSTR strings and returns nothing. Adding only at the end keeps the earlier
 * slot positions the same as in the previous revisions.
 */
namespace BelreVo.Interop.MelsaTor
{
    using System;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;

    /// <summary>
    /// This Guid differs from that of each earlier revision, so a native object must answer
    /// QueryInterface for this exact ID before a cast to this interface succeeds.
    /// </summary>
    [TypeLibType(TypeLibTypeFlags.FOleAutomation), InterfaceType(ComInterfaceType.InterfaceIsIUnknown), ComImport, Guid("F18C25B3-9E67-41DC-A3F9-72B0C6D84E1A")]
    public interface IMelsaTorComponent5 : IMelsaTorComponent4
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
        /// <summary>
        /// Appears to COM as a set-only property named Property, keyed by a ComponentProperties_t
        /// value; the assigned object is packed into a VARIANT.
        /// </summary>
        [IndexerName("Property"), DispId(0x60010005)]
        object this[[In] ComponentProperties_t prop] { [MethodImpl(MethodImplOptions.InternalCall)] [param: In, MarshalAs(UnmanagedType.Struct)] set; }
        [MethodImpl(MethodImplOptions.InternalCall)]
        void Print();
        [MethodImpl(MethodImplOptions.InternalCall)]
        void Download();
        [MethodImpl(MethodImplOptions.InternalCall)]
        void NotifyActivate([In] bool activated, [In] uint message, [In] uint hwnd, [In] int cursorX, [In] int cursorY);
        [MethodImpl(MethodImplOptions.InternalCall)]
        void Zoom([In] ZoomAction_t action);
        [MethodImpl(MethodImplOptions.InternalCall)]
        void RefreshData();
        [MethodImpl(MethodImplOptions.InternalCall)]
        void UpdateProperties([In, MarshalAs(UnmanagedType.Interface)] IArgsMap props);
        [DispId(0x6001000C)]
        IArgsMap PropertyBag { [MethodImpl(MethodImplOptions.InternalCall)] [param: In, MarshalAs(UnmanagedType.Interface)] set; }
        [MethodImpl(MethodImplOptions.InternalCall)]
        void Save();
        [MethodImpl(MethodImplOptions.InternalCall)]
        void OpenOptionsDialog();
        [MethodImpl(MethodImplOptions.InternalCall)]
        void OpenSelectedDocument();
        /// <summary>
        /// Elements are marshaled as VARIANTs, so this array may hold values of mixed types, unlike
        /// the BSTR-only array taken by UpdateSymbols.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        void SetActivePortfolios([In, MarshalAs(UnmanagedType.SafeArray, SafeArraySubType=VarEnum.VT_VARIANT)] Array portfolioNames);
        [MethodImpl(MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.SafeArray, SafeArraySubType=VarEnum.VT_BSTR)]
        Array EnumScriptActions();
        [MethodImpl(MethodImplOptions.InternalCall)]
        void RunScriptAction([In, MarshalAs(UnmanagedType.BStr)] string actionType, [In, MarshalAs(UnmanagedType.Interface)] IArgsMap args, [In, MarshalAs(UnmanagedType.BStr)] string ticker, [In, MarshalAs(UnmanagedType.BStr)] string file);
        [MethodImpl(MethodImplOptions.InternalCall)]
        void OnExportToScript([In, MarshalAs(UnmanagedType.Interface)] IArgsMap args);
        [MethodImpl(MethodImplOptions.InternalCall)]
        void SetFocusOnIdentifierWidget();
        [MethodImpl(MethodImplOptions.InternalCall)]
        void OnScreenPositionChanging();
        /// <summary>
        /// Both arguments are converted to BSTRs. Because the signature does not preserve the
        /// HRESULT, a failing HRESULT from the native side surfaces as an exception instead of a
        /// return value.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        void action([In, MarshalAs(UnmanagedType.BStr)] string action, [In, MarshalAs(UnmanagedType.BStr)] string payload);
    }
}
