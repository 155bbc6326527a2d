/*
 * Declares the vtable-bound COM contract for a LorraNex object, where each member has no managed
 * body and the runtime forwards the call to the native object. Strings cross as BSTRs, object
 * values as VARIANTs and bool values as VARIANT_BOOL. No member preserves its signature, so a
 * failing HRESULT surfaces as an exception and the declared return type maps to the native [out,
 * retval] slot. The 36 members match, name for name and in the same order, the DispId 1 to 36
 * members of LorraNexClass, except that GetIDLookupIdents returns its result through an out
 * VARIANT here.
 */
namespace BelreVo.Interop.LorraNex {
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;
    
    
    /// <summary>
    /// The GUID is the interface identifier that QueryInterface looks up. InterfaceIsIUnknown means
    /// calls bind by vtable slot, not by DispId, so inserting, removing or reordering any member
    /// below shifts every later slot and calls the wrong native method.
    /// </summary>
    [System.Runtime.InteropServices.GuidAttribute("8ADDB223-42ED-4FAE-AEDC-2BE8A50B1972")]
    [InterfaceTypeAttribute(ComInterfaceType.InterfaceIsIUnknown)]
    [ComImportAttribute()]
    public interface ILorraNex {
        
        /// <summary>
        /// This is slot 3, the first after QueryInterface, AddRef and Release. The VARIANT result
        /// becomes a boxed value, or null for VT_EMPTY, so callers must test its runtime type.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.Struct)]
        object GetCurrentIdent();

        /// <summary>
        /// The flag is marshaled as VARIANT_BOOL, so true arrives natively as -1 and false as 0.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.Struct)]
        object GetAllIdents(
                    [In()] bool bOnlyValidatedIdents);

        /// <summary>
        /// Unlike its neighbours, this member hands back its result through an out VARIANT rather
        /// than the return slot, so the caller passes an object variable with out.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        void GetIDLookupIdents(
                    [MarshalAs(UnmanagedType.Struct)] out object identifiers);

        [MethodImpl(MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.Struct)]
        object GetPortfolioIdents(
                    [In()] [MarshalAs(UnmanagedType.BStr)] string filename, 
                    [In()] bool bFromLatestDate);


        /// <summary>
        /// The bool result comes from the native [out, retval] VARIANT_BOOL, and a null identifier
        /// crosses as a null BSTR.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        bool IsValid(
                    [In()] [MarshalAs(UnmanagedType.BStr)] string identifier);

        /// <summary>
        /// The object argument becomes a VARIANT, so a managed array passed here travels as a
        /// SAFEARRAY inside it, while the Str variants take a single BSTR.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        bool AddIdentsArray(
                    [In()] [MarshalAs(UnmanagedType.Struct)] object identifiers, 
                    [In()] bool bStripISO);

        [MethodImpl(MethodImplOptions.InternalCall)]
        bool AddIdentsStr(
                    [In()] [MarshalAs(UnmanagedType.BStr)] string identifiers, 
                    [In()] bool bStripISO);

        [MethodImpl(MethodImplOptions.InternalCall)]
        bool SetIdentsArray(
                    [In()] [MarshalAs(UnmanagedType.Struct)] object identifiers, 
                    [In()] bool bStripISO);

        [MethodImpl(MethodImplOptions.InternalCall)]
        bool SetIdentsStr(
                    [In()] [MarshalAs(UnmanagedType.BStr)] string identifiers, 
                    [In()] bool bStripISO);

        [MethodImpl(MethodImplOptions.InternalCall)]
        void ClearBox();

        [MethodImpl(MethodImplOptions.InternalCall)]
        void ClearWidget();

        [MethodImpl(MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.Struct)]
        object GetArgs();

        /// <summary>
        /// GetArgs and SetArgs pass an untyped VARIANT in both directions, so the managed signature
        /// places no limit on the shape of the value.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        void SetArgs(
                    [In()] [MarshalAs(UnmanagedType.Struct)] object args);

        [MethodImpl(MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.Struct)]
        object GetCustomIdentKey();

        [MethodImpl(MethodImplOptions.InternalCall)]
        void SetCustomIdentKey(
                    [In()] [MarshalAs(UnmanagedType.BStr)] string customKey);

        [MethodImpl(MethodImplOptions.InternalCall)]
        void Enable();

        [MethodImpl(MethodImplOptions.InternalCall)]
        void Disable();

        [MethodImpl(MethodImplOptions.InternalCall)]
        bool IsEnabled();

        [MethodImpl(MethodImplOptions.InternalCall)]
        void ShowWidget();

        [MethodImpl(MethodImplOptions.InternalCall)]
        void HideWidget();

        [MethodImpl(MethodImplOptions.InternalCall)]
        bool IsHidden();

        [MethodImpl(MethodImplOptions.InternalCall)]
        void SetDefaultWidgetText(
                    [In()] [MarshalAs(UnmanagedType.BStr)] string defaultText);


        [MethodImpl(MethodImplOptions.InternalCall)]
        void SetTooltip(
                    [In()] [MarshalAs(UnmanagedType.BStr)] string tooltip);

        [MethodImpl(MethodImplOptions.InternalCall)]
        void SetFocus(
                    [In()] bool bHighlightText);


        [MethodImpl(MethodImplOptions.InternalCall)]
        bool HasFocus();

        [MethodImpl(MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.Struct)]
        object GetWnd();

        [MethodImpl(MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.Struct)]
        object GetWidth();

        /// <summary>
        /// A boxed int such as 120 marshals as VT_I4 and null as VT_EMPTY; GetWidth likewise
        /// returns its value boxed.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        void SetWidth(
                    [In()] [MarshalAs(UnmanagedType.Struct)] object newWidth);

        [MethodImpl(MethodImplOptions.InternalCall)]
        void SetLocalExchange(
                    [In()] [MarshalAs(UnmanagedType.BStr)] string localExchange);

        [MethodImpl(MethodImplOptions.InternalCall)]
        void SetControllerIDLookupFlag(
                    [In()] [MarshalAs(UnmanagedType.BStr)] string idLookupFlag);

        [MethodImpl(MethodImplOptions.InternalCall)]
        void SetAppModelILTypeFlag(
                    [In()] [MarshalAs(UnmanagedType.BStr)] string ilTypeFlag);

        [MethodImpl(MethodImplOptions.InternalCall)]
        void SetAppModelILArgs(
                    [In()] [MarshalAs(UnmanagedType.BStr)] string ilArgs);

        [MethodImpl(MethodImplOptions.InternalCall)]
        void SetIsComboIDLookup(
                    [In()] bool isComboIDLookup);

        [MethodImpl(MethodImplOptions.InternalCall)]
        void SetAddEdgarLookup(
                    [In()] bool addEdgarLookup);

        [MethodImpl(MethodImplOptions.InternalCall)]
        void SetUseMarqueeLookup(
                    [In()] bool useMarqueeLookup);

        /// <summary>
        /// This is the last slot, 38 (3 + 35), so a member inserted anywhere above it would move
        /// this slot.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.Struct)]
        object RunCommand(
                    [In()] [MarshalAs(UnmanagedType.Struct)] object varInput);
    }
}
