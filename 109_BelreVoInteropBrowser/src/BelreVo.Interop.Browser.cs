/*
 * Declares the managed side of a COM browser component: bit-flag enums for context-menu state,
 * enums for page setup and property access, and _DBrowser, a dispatch-only interface. The runtime
 * turns each _DBrowser call into an IDispatch::Invoke keyed by its DispId. A caller holds the
 * component as a COM object, casts it to _DBrowser and calls its methods. Strings cross as BSTRs,
 * arrays as SAFEARRAYs and enums as their integer values. The methods have no managed body.
 */
namespace BelreVo.Interop.Browser
{
    using System;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;

    /// <summary>
    /// Each member is a single bit, so a capability set is the bitwise OR of its bits and a test is
    /// (value &amp; MENU_CAN_COPY) != 0. For example, cut plus copy is 4 | 8 = 12. The enum has no
    /// [Flags] attribute, so ToString on 12 prints "12" rather than member names.
    /// </summary>
    public enum MenuCapabilityBits
    {
        MENU_CAN_DO_NONE = 0,
        MENU_CAN_UNDO = 1,
        MENU_CAN_REDO = 2,
        MENU_CAN_CUT = 4,
        MENU_CAN_COPY = 8,
        MENU_CAN_PASTE = 0x10,
        MENU_CAN_DELETE = 0x20,
        MENU_CAN_SELECT_ALL = 0x40,
        MENU_CAN_TRANSLATE = 0x80,
        /// <summary>
        /// The navigation bits sit at 0x10000000 and 0x20000000, well above the editing bits, so
        /// copy plus back is 0x20000008 and each bit can still be tested on its own.
        /// </summary>
        MENU_CAN_GO_FORWARD = 0x10000000,
        MENU_CAN_GO_BACK = 0x20000000,

        /// <summary>
        /// The names 069's context menu reads the editing bits by.
        /// </summary>
        MENU_CAPABILITY_UNDO = MENU_CAN_UNDO,
        /// <summary>
        /// These aliases share values with the MENU_CAN_ members, so Enum.ToString or Enum.GetName
        /// on such a value may return either name; compare numbers, not strings.
        /// </summary>
        MENU_CAPABILITY_REDO = MENU_CAN_REDO,
        MENU_CAPABILITY_CUT = MENU_CAN_CUT,
        MENU_CAPABILITY_COPY = MENU_CAN_COPY,
        MENU_CAPABILITY_PASTE = MENU_CAN_PASTE,
        MENU_CAPABILITY_DELETE = MENU_CAN_DELETE
    }

    /// <summary>
    /// Element types combine the same way: a value with the link and image bits set is 4 | 8 = 12,
    /// while MENUTYPE_NONE (0) means no bit is set. As with the capabilities, there is no [Flags]
    /// attribute.
    /// </summary>
    public enum MenuElementBits
    {
        MENUTYPE_NONE = 0,
        MENUTYPE_PAGE = 1,
        MENUTYPE_FRAME = 2,
        MENUTYPE_LINK = 4,
        MENUTYPE_IMAGE = 8,
        MENUTYPE_SELECTION = 0x10,
        MENUTYPE_EDITABLE = 0x20,
        MENUTYPE_MISSPELLED_WORD = 0x40,
        MENUTYPE_VIDEO = 0x80,
        MENUTYPE_AUDIO = 0x100,

        /// <summary>
        /// The names 069's context menu reads the element types by.
        /// </summary>
        MENU_TYPE_PAGE = MENUTYPE_PAGE,
        /// <summary>
        /// Like the capability aliases, these share values with the MENUTYPE_ members, so name
        /// lookups on such a value may return either name.
        /// </summary>
        MENU_TYPE_LINK = MENUTYPE_LINK,
        MENU_TYPE_IMAGE = MENUTYPE_IMAGE,
        MENU_TYPE_EDITABLE = MENUTYPE_EDITABLE
    }

    /// <summary>
    /// With no explicit values, the members number from 0 in declaration order (PORTRAIT 0,
    /// LANDSCAPE 1), so reordering them changes the integers any consumer sees.
    /// </summary>
    public enum PageOrientation
    {
        PORTRAIT,
        LANDSCAPE
    }

    /// <summary>
    /// Values run from LETTER 0 to CUSTOM 5 and are fixed only by declaration order.
    /// </summary>
    public enum PageType
    {
        LETTER,
        LEGAL,
        EXECUTIVE,
        A3,
        A4,
        CUSTOM
    }

    /// <summary>
    /// Passed by value to RegisterProperty, where READ_WRITE arrives as 0 and READ_ONLY as 1;
    /// reordering would swap them.
    /// </summary>
    public enum PropertyAccessType
    {
        READ_WRITE,
        READ_ONLY
    }

    /// <summary>
    /// The Guid is the interface ID the COM object is queried for, and InterfaceIsIDispatch makes
    /// every call late-bound through IDispatch. Each DispId must therefore match the component's
    /// own. Member order here does not affect dispatch, which is why RegisterPublicFunction can
    /// carry 0x2b among the low numbers.
    /// </summary>
    [ComImport, Guid("352C309F-9DAD-47B8-83FF-C4DB538496FA"), TypeLibType(TypeLibTypeFlags.FDispatchable), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    public interface _DBrowser
    {
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(1)]
        void Copy();
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(2)]
        void Cut();
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(3)]
        void Delete();
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(4)]
        void Execute([MarshalAs(UnmanagedType.BStr)] string javaScript);
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(5)]
        void GoBack();
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(6)]
        void GoForward();
        /// <summary>
        /// Each string is marshaled as a BSTR; postData and headers carry [Optional] so callers may
        /// leave them out.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(7)]
        void LoadUrl([MarshalAs(UnmanagedType.BStr)] string url, [Optional, MarshalAs(UnmanagedType.BStr)] string postData, [Optional, MarshalAs(UnmanagedType.BStr)] string headers);
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(8)]
        void Paste();
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(9)]
        void Print();
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(10)]
        void Redo();
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(11)]
        void RegisterFunction([MarshalAs(UnmanagedType.BStr)] string functionName, [MarshalAs(UnmanagedType.BStr)] string namespaceName);
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x2b)]
        void RegisterPublicFunction([MarshalAs(UnmanagedType.BStr)] string functionName, [MarshalAs(UnmanagedType.BStr)] string namespaceName);
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(12)]
        void Reload();
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(13)]
        void ForceReload();
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(14)]
        void SelectAll();
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(15)]
        void StopLoad();
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x10)]
        void Undo();
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x11)]
        void ViewSource();
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x13)]
        void LoadSourceString([MarshalAs(UnmanagedType.BStr)] string sourceString, [MarshalAs(UnmanagedType.BStr)] string target);
        /// <summary>
        /// authArgs is sent as a SAFEARRAY of VARIANTs, so an object[] may mix element types.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(20)]
        void SetAuthentication(BelreVo.Interop.Browser.AuthType AuthType, [MarshalAs(UnmanagedType.SafeArray, SafeArraySubType=VarEnum.VT_VARIANT)] Array authArgs);
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x17)]
        void LaunchInspector();
        /// <summary>
        /// [In] marks all three arguments as flowing one way into the component; nothing is
        /// marshaled back.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x18)]
        void RegisterProperty([MarshalAs(UnmanagedType.BStr), In] string propertyName, [MarshalAs(UnmanagedType.BStr), In] string namespaceName, [In] BelreVo.Interop.Browser.PropertyAccessType PropertyAccessType);
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x19)]
        void ForceGarbageCollection();
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x1b)]
        void ShowFindDialog();
        /// <summary>
        /// FHidden hides this member from type-library browsers; it can still be called through
        /// DispId 0x1c.
        /// </summary>
        [TypeLibFunc(TypeLibFuncFlags.FHidden), DispId(0x1c), MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        void DisableDomainWhitelisting(bool disableWhitelisting);
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x1d)]
        void DisableSecureWhitelisting(bool disableWhitelisting);
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(30)]
        void StartDownload([MarshalAs(UnmanagedType.BStr), In] string url);
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x1f)]
        void RegisterEvent([MarshalAs(UnmanagedType.BStr), In] string eventName, [MarshalAs(UnmanagedType.BStr), In] string namespaceName);
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x2c)]
        void RegisterPublicEvent([MarshalAs(UnmanagedType.BStr), In] string eventName, [MarshalAs(UnmanagedType.BStr), In] string namespaceName);
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x20)]
        void OnScreenPositionChanging();
        /// <summary>
        /// A bool parameter on a COM interface is marshaled as VARIANT_BOOL by default, so true
        /// arrives as -1 and false as 0.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x21)]
        void DisableJavascriptApi(bool DisableJavascriptApi);
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x22)]
        void SetFocus(bool SetFocus);
        /// <summary>
        /// filters should be a string array because it is sent as a SAFEARRAY of BSTR; _callback is
        /// marked Struct, so it travels inside a VARIANT.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x23)]
        void StartEventTracing([MarshalAs(UnmanagedType.SafeArray, SafeArraySubType=VarEnum.VT_BSTR), In] Array filters, [MarshalAs(UnmanagedType.Struct), In] object _callback);
        /// <summary>
        /// The callback uses the same VARIANT-wrapped form as in StartEventTracing, and filename
        /// crosses as a BSTR.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x24)]
        void EndEventTracing([MarshalAs(UnmanagedType.BStr), In] string filename, [MarshalAs(UnmanagedType.Struct), In] object _callback);
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x25)]
        void SetWindowPosToZero();
        /// <summary>
        /// Width and height are passed as 32-bit signed ints; the interface itself sets no range on
        /// them.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(40)]
        void SetSize([In] int width, [In] int height);
    }
}
