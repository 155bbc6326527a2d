/*
 * Declares the next revision of the native component's COM interface, which is again bound by
 * vtable position through the runtime-callable wrapper. The slots of IMelsaTorComponent3 are
 * repeated in identical order so that the layout matches. OnScreenPositionChanging is added as the
 * one new slot after SetFocusOnIdentifierWidget. Code holding this interface can call every
 * earlier member too, and a cast to it succeeds only on objects that answer for this interface ID.
 */
namespace BelreVo.Interop.MelsaTor
{
    using System;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;

    [TypeLibType(TypeLibTypeFlags.FOleAutomation), Guid("0230397A-4874-43AA-BEC1-53ED25D932DE"), ComImport, InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    public interface IMelsaTorComponent4 : IMelsaTorComponent3
    {
        [MethodImpl(MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.Struct)]
        object Poke([In, MarshalAs(UnmanagedType.BStr)] string msg);
        [DispId(0x60010001)]
        IMelsaTorController MelsaTorController { [MethodImpl(MethodImplOptions.InternalCall)] [param: In, MarshalAs(UnmanagedType.Interface)] set; }
        [MethodImpl(MethodImplOptions.InternalCall)]
        void UpdateSymbol([In, MarshalAs(UnmanagedType.BStr)] string symbol);
        /// <summary>
        /// The bool argument and result use default COM interop marshaling, which sends them as
        /// VARIANT_BOOL rather than as a one-byte value.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        bool CanClose([In] bool hostSavePending);
        /// <summary>
        /// The argument must hold strings, since it is marshaled as a SAFEARRAY whose elements are
        /// BSTRs.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        void UpdateSymbols([In, MarshalAs(UnmanagedType.SafeArray, SafeArraySubType=VarEnum.VT_BSTR)] Array symbols);
        [IndexerName("Property"), DispId(0x60010005)]
        object this[[In] ComponentProperties_t prop] { [MethodImpl(MethodImplOptions.InternalCall)] [param: In, MarshalAs(UnmanagedType.Struct)] set; }
        [MethodImpl(MethodImplOptions.InternalCall)]
        void Print();
        [MethodImpl(MethodImplOptions.InternalCall)]
        void Download();
        /// <summary>
        /// The message and window handle travel as 32-bit unsigned values, and the cursor position
        /// as signed 32-bit integers.
        /// </summary>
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
        [MethodImpl(MethodImplOptions.InternalCall)]
        void SetActivePortfolios([In, MarshalAs(UnmanagedType.SafeArray, SafeArraySubType=VarEnum.VT_VARIANT)] Array portfolioNames);
        [return: MarshalAs(UnmanagedType.SafeArray, SafeArraySubType=VarEnum.VT_BSTR)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        Array EnumScriptActions();
        [MethodImpl(MethodImplOptions.InternalCall)]
        void RunScriptAction([In, MarshalAs(UnmanagedType.BStr)] string actionType, [In, MarshalAs(UnmanagedType.Interface)] IArgsMap args, [In, MarshalAs(UnmanagedType.BStr)] string ticker, [In, MarshalAs(UnmanagedType.BStr)] string file);
        [MethodImpl(MethodImplOptions.InternalCall)]
        void OnExportToScript([In, MarshalAs(UnmanagedType.Interface)] IArgsMap args);
        [MethodImpl(MethodImplOptions.InternalCall)]
        void SetFocusOnIdentifierWidget();
        /// <summary>
        /// This is the new slot in this revision; a native object that implements only
        /// IMelsaTorComponent3 has no method at this position.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        void OnScreenPositionChanging();
    }
}
