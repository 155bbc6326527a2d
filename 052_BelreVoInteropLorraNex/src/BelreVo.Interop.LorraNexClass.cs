/*
 * Binds the LorraNex COM coclass, so that constructing LorraNexClass has COM create the native
 * object from the class GUID, which serves as its CLSID. Every method is a virtual extern with no
 * managed body, and the runtime routes each call to that object. DispIds 1 to 36 follow the member
 * order of ILorraNex, so late-bound IDispatch callers and vtable callers reach the same
 * operations. ClassInterfaceType.None adds no generated class interface, and FCanCreate marks the
 * coclass as creatable. Events come through connection points on the source interface named in
 * ComSourceInterfaces, a \0-terminated list whose entry must match that type's full name exactly.
 */
namespace BelreVo.Interop.LorraNex {
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;
    
    
    [System.Runtime.InteropServices.GuidAttribute("94200429-9296-4F52-B759-3E3ABC677B56")]
    [ClassInterfaceAttribute(ClassInterfaceType.None)]
    [TypeLibTypeAttribute((TypeLibTypeFlags.FCanCreate | TypeLibTypeFlags.FControl))]
    [ComSourceInterfacesAttribute("BelreVo.Interop.LorraNex._DLorraNexEvents\0")]
    [ComImportAttribute()]
    public partial class LorraNexClass : _DLorraNex, LorraNex, _DLorraNexEvents_Event {
        
        /// <summary>
        /// This method holds no managed state; whatever it reports lives in the COM object, since
        /// the class declares no fields.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.Struct)]
        [DispId(1)]
        public virtual extern object GetCurrentIdent();

        /// <summary>
        /// The VARIANT_BOOL argument crosses as -1 for true and 0 for false, and the VARIANT result
        /// is boxed or null.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.Struct)]
        [DispId(2)]
        public virtual extern object GetAllIdents(
                    [In()] bool bOnlyValidatedIdents);

        /// <summary>
        /// On the dispatch class this returns the identifiers as a VARIANT, while ILorraNex hands
        /// them back through an out parameter, so the two declarations are not interchangeable.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.Struct)]
        [DispId(3)]
        public virtual extern object GetIDLookupIdents();

        /// <summary>
        /// The native method receives the filename first as a BSTR and then the flag; a null
        /// filename crosses as a null BSTR.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
       [return: MarshalAs(UnmanagedType.Struct)]
        [DispId(4)]
        public virtual extern object GetPortfolioIdents(
                    [In()] [MarshalAs(UnmanagedType.BStr)] string filename, 
                    [In()] bool bFromLatestDate);

        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(5)]
        public virtual extern bool IsValid(
                    [In()] [MarshalAs(UnmanagedType.BStr)] string identifier);

        /// <summary>
        /// The identifiers go out as one VARIANT, so a managed string[] such as {"A", "B"} crosses
        /// as a SAFEARRAY of BSTR inside it; the Str forms at DispIds 7 and 9 take one BSTR
        /// instead.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(6)]
        public virtual extern bool AddIdentsArray(
                    [In()] [MarshalAs(UnmanagedType.Struct)] object identifiers, 
                    [In()] bool bStripISO);

        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(7)]
        public virtual extern bool AddIdentsStr(
                    [In()] [MarshalAs(UnmanagedType.BStr)] string identifiers, 
                    [In()] bool bStripISO);

        /// <summary>
        /// This method has the same argument shape as AddIdentsArray, so only its DispId, 8 instead
        /// of 6, tells the two apart in a late-bound call.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(8)]
        public virtual extern bool SetIdentsArray(
                    [In()] [MarshalAs(UnmanagedType.Struct)] object identifiers, 
                    [In()] bool bStripISO);


        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(9)]
        public virtual extern bool SetIdentsStr(
                    [In()] [MarshalAs(UnmanagedType.BStr)] string identifiers, 
                    [In()] bool bStripISO);

        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(10)]
        public virtual extern void ClearBox();

        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(11)]
        public virtual extern void ClearWidget();

        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.Struct)]
        [DispId(12)]
        public virtual extern object GetArgs();

        /// <summary>
        /// SetArgs accepts any object the marshaler can place in a VARIANT, and GetArgs at DispId
        /// 12 returns the same untyped kind of value.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(13)]
        public virtual extern void SetArgs(
                    [In()] [MarshalAs(UnmanagedType.Struct)] object args);

        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.Struct)]
        [DispId(14)]
        public virtual extern object GetCustomIdentKey();

        /// <summary>
        /// The key goes in as a BSTR, but GetCustomIdentKey at DispId 14 returns a VARIANT, so
        /// reading the key back yields object, not string, and needs a cast or type test.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(15)]
        public virtual extern void SetCustomIdentKey(
                    [In()] [MarshalAs(UnmanagedType.BStr)] string customKey);

        /// <summary>
        /// Enable, Disable and IsEnabled occupy DispIds 16 to 18, and the state IsEnabled reports
        /// is held only by the COM object.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(16)]
        public virtual extern void Enable();

        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(17)]
        public virtual extern void Disable();

        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(18)]
        public virtual extern bool IsEnabled();

        /// <summary>
        /// ShowWidget, HideWidget and IsHidden at DispIds 19 to 21 likewise read and change state
        /// held only by the COM object.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(19)]
        public virtual extern void ShowWidget();

        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(20)]
        public virtual extern void HideWidget();

        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(21)]
        public virtual extern bool IsHidden();

        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(22)]
        public virtual extern void SetDefaultWidgetText(
                    [In()] [MarshalAs(UnmanagedType.BStr)] string defaultText);

        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(23)]
        public virtual extern void SetTooltip(
                    [In()] [MarshalAs(UnmanagedType.BStr)] string tooltip);

        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(24)]
        public virtual extern void SetFocus(
                    [In()] bool bHighlightText);

        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(25)]
        public virtual extern bool HasFocus();

        /// <summary>
        /// The value arrives boxed in whatever type the native side put in the VARIANT, so callers
        /// should convert it rather than cast to a fixed type.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.Struct)]
        [DispId(26)]
        public virtual extern object GetWnd();

        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.Struct)]
        [DispId(27)]
        public virtual extern object GetWidth();

        /// <summary>
        /// The width goes out as a VARIANT: 120 as an int becomes VT_I4, a double becomes VT_R8 and
        /// null becomes VT_EMPTY.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(28)]
        public virtual extern void SetWidth(
                    [In()] [MarshalAs(UnmanagedType.Struct)] object newWidth);

        /// <summary>
        /// DispIds 29 to 32 each pass one BSTR, and a null string crosses as a null BSTR.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(29)]
        public virtual extern void SetLocalExchange(
                    [In()] [MarshalAs(UnmanagedType.BStr)] string localExchange);

        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(30)]
        public virtual extern void SetControllerIDLookupFlag(
                    [In()] [MarshalAs(UnmanagedType.BStr)] string idLookupFlag);

        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(31)]
        public virtual extern void SetAppModelILTypeFlag(
                    [In()] [MarshalAs(UnmanagedType.BStr)] string ilTypeFlag);

        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(32)]
        public virtual extern void SetAppModelILArgs(
                    [In()] [MarshalAs(UnmanagedType.BStr)] string ilArgs);

        /// <summary>
        /// DispIds 33 to 35 each take one VARIANT_BOOL switch and return nothing.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(33)]
        public virtual extern void SetIsComboIDLookup(
                    [In()] bool isComboIDLookup);

        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(34)]
        public virtual extern void SetAddEdgarLookup(
                    [In()] bool addEdgarLookup);

        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(35)]
        public virtual extern void SetUseMarqueeLookup(
                    [In()] bool useMarqueeLookup);

        /// <summary>
        /// DispId 36 is the last one. Both the input and the result are untyped VARIANTs, so the
        /// managed signature fixes neither shape, and a null input crosses as VT_EMPTY.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.Struct)]
        [DispId(36)]
        public virtual extern object RunCommand(
                    [In()] [MarshalAs(UnmanagedType.Struct)] object varInput);
    }
}
