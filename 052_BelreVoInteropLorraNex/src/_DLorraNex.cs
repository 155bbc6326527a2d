/*
 * Declares the managed COM bindings for an identifier-entry widget control: the dispinterface for
 * its calls, the dispinterface for its outgoing events, one delegate per event, the event
 * interface that ties those delegates to an event provider, and the coclass interface and class
 * that put calls and events on one object. Calls on _DLorraNex go through IDispatch by DispId.
 * Object-typed values cross as VARIANTs, strings as BSTRs and bools as VARIANT_BOOLs. Events
 * travel the other way: the control invokes a _DLorraNexEvents member, and a handler attached
 * through LorraNex or LorraNexClass receives the same arguments through the matching delegate.
 * Each delegate therefore repeats the parameter list and marshaling of the source method it is
 * named for, and the two must change together.
 */
namespace BelreVo.Interop.LorraNex {
    using System;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;

    /// <summary>
    /// Dispatch interface of the identifier widget control, with the DispIds of LorraNexClass.
    /// </summary>
    [Guid("1705C6EC-9CE9-4322-9795-39829AB6BD8E")]
    [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    [TypeLibType(TypeLibTypeFlags.FDispatchable)]
    [ComImport]
    public interface _DLorraNex {
        
        /// <summary>
        /// Calls reach the control through IDispatch by DispId 1, so the DispIds, not the order of
        /// members, select the control method. The result arrives as a VARIANT converted to a
        /// managed object, so callers must test its runtime type, and an empty VARIANT comes back
        /// as null.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.Struct)]
        [DispId(1)]
        object GetCurrentIdent();

        /// <summary>
        /// The flag crosses as a VARIANT_BOOL. The returned VARIANT is converted as in
        /// GetCurrentIdent, so a SAFEARRAY result reaches managed code as a System.Array.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.Struct)]
        [DispId(2)]
        object GetAllIdents(
                    [In()] bool bOnlyValidatedIdents);

        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.Struct)]
        [DispId(3)]
        object GetIDLookupIdents();

        /// <summary>
        /// The file name is passed as a BSTR and the flag as a VARIANT_BOOL, both unchanged. The
        /// result is again an untyped VARIANT.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
       [return: MarshalAs(UnmanagedType.Struct)]
        [DispId(4)]
        object GetPortfolioIdents(
                    [In()] [MarshalAs(UnmanagedType.BStr)] string filename, 
                    [In()] bool bFromLatestDate);

        /// <summary>
        /// Gives the control's answer for one identifier string as a managed bool.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(5)]
        bool IsValid(
                    [In()] [MarshalAs(UnmanagedType.BStr)] string identifier);

        /// <summary>
        /// The identifiers cross as a VARIANT: a managed string[] becomes a SAFEARRAY of BSTR and
        /// an object[] becomes a SAFEARRAY of VARIANT, so the element type the caller picks decides
        /// what the control receives.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(6)]
        bool AddIdentsArray(
                    [In()] [MarshalAs(UnmanagedType.Struct)] object identifiers, 
                    [In()] bool bStripISO);

        /// <summary>
        /// Takes the same list as AddIdentsArray, with the same bStripISO flag, but as one BSTR.
        /// Splitting the string into identifiers is done by the control, not by this binding.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(7)]
        bool AddIdentsStr(
                    [In()] [MarshalAs(UnmanagedType.BStr)] string identifiers, 
                    [In()] bool bStripISO);

        /// <summary>
        /// Has the same parameter shapes as AddIdentsArray under a different DispId, so calling the
        /// wrong member of the Add and Set pairs still compiles, and only the DispId tells them
        /// apart at run time.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(8)]
        bool SetIdentsArray(
                    [In()] [MarshalAs(UnmanagedType.Struct)] object identifiers, 
                    [In()] bool bStripISO);

        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(9)]
        bool SetIdentsStr(
                    [In()] [MarshalAs(UnmanagedType.BStr)] string identifiers, 
                    [In()] bool bStripISO);

        /// <summary>
        /// ClearBox and ClearWidget take no arguments and return nothing, so the binding exposes no
        /// difference between them beyond DispIds 10 and 11.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(10)]
        void ClearBox();

        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(11)]
        void ClearWidget();

        /// <summary>
        /// GetArgs and SetArgs use the same untyped VARIANT, so the object read here has the shape
        /// SetArgs accepts.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.Struct)]
        [DispId(12)]
        object GetArgs();

        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(13)]
        void SetArgs(
                    [In()] [MarshalAs(UnmanagedType.Struct)] object args);

        /// <summary>
        /// The key is read back as a VARIANT but written as a BSTR, so code that reads and then
        /// sets it must convert the returned object to a string itself.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.Struct)]
        [DispId(14)]
        object GetCustomIdentKey();

        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(15)]
        void SetCustomIdentKey(
                    [In()] [MarshalAs(UnmanagedType.BStr)] string customKey);

        /// <summary>
        /// Enable and Disable take no arguments. IsEnabled, at DispId 18, reads the resulting state
        /// back as a bool.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(16)]
        void Enable();

        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(17)]
        void Disable();

        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(18)]
        bool IsEnabled();

        /// <summary>
        /// ShowWidget and HideWidget pair with IsHidden at DispId 21, in the same way Enable and
        /// Disable pair with IsEnabled.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(19)]
        void ShowWidget();

        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(20)]
        void HideWidget();

        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(21)]
        bool IsHidden();

        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(22)]
        void SetDefaultWidgetText(
                    [In()] [MarshalAs(UnmanagedType.BStr)] string defaultText);

        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(23)]
        void SetTooltip(
                    [In()] [MarshalAs(UnmanagedType.BStr)] string tooltip);

        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(24)]
        void SetFocus(
                    [In()] bool bHighlightText);

        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(25)]
        bool HasFocus();

        /// <summary>
        /// The window comes back as an untyped VARIANT rather than an IntPtr, so the caller
        /// receives whatever the control stores in it as a boxed value and must convert it to a
        /// handle itself.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.Struct)]
        [DispId(26)]
        object GetWnd();

        /// <summary>
        /// The width is read and written as a VARIANT, so an int, a double or a string all marshal
        /// without error here, and only the control accepts or rejects the type.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.Struct)]
        [DispId(27)]
        object GetWidth();

        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(28)]
        void SetWidth(
                    [In()] [MarshalAs(UnmanagedType.Struct)] object newWidth);

        /// <summary>
        /// This setter and the ones after it, through SetUseMarqueeLookup, each pass one BSTR or
        /// bool setting and return nothing, so the binding gives the caller no result to check.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(29)]
        void SetLocalExchange(
                    [In()] [MarshalAs(UnmanagedType.BStr)] string localExchange);

        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(30)]
        void SetControllerIDLookupFlag(
                    [In()] [MarshalAs(UnmanagedType.BStr)] string idLookupFlag);

        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(31)]
        void SetAppModelILTypeFlag(
                    [In()] [MarshalAs(UnmanagedType.BStr)] string ilTypeFlag);

        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(32)]
        void SetAppModelILArgs(
                    [In()] [MarshalAs(UnmanagedType.BStr)] string ilArgs);

        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(33)]
        void SetIsComboIDLookup(
                    [In()] bool isComboIDLookup);

        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(34)]
        void SetAddEdgarLookup(
                    [In()] bool addEdgarLookup);

        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(35)]
        void SetUseMarqueeLookup(
                    [In()] bool useMarqueeLookup);

        /// <summary>
        /// A general entry point with one VARIANT in and one out, so the command, its arguments and
        /// the form of the reply are agreed with the control, not fixed by this interface.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.Struct)]
        [DispId(36)]
        object RunCommand(
                    [In()] [MarshalAs(UnmanagedType.Struct)] object varInput);
    
    }

    /// <summary>
    /// Source interface of the control. Values a handler gives back (isValid, widgetHandlesAction)
    /// cross by reference.
    /// </summary>
    [Guid("1275A5CA-1741-4BD4-AA71-E62594D1AFFC")]
    [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    [TypeLibType(TypeLibTypeFlags.FDispatchable)]
    [ComImport]
    public interface _DLorraNexEvents {
        /// <summary>
        /// The control calls these on the sink by DispIds 1 to 7. The identifiers arrive as a
        /// SAFEARRAY of VARIANT converted into a managed Array whose elements are objects.
        /// </summary>
        [PreserveSig, DispId(1)]
        void IdentifierChanged([In, MarshalAs(UnmanagedType.SafeArray, SafeArraySubType = VarEnum.VT_VARIANT)] Array identifiers);

        [PreserveSig, DispId(2)]
        void ClearedWidget();

        /// <summary>
        /// isValid is In and Out, so whatever value is left in it after the handlers return is
        /// marshaled back into the control's VARIANT. A bool set here crosses as VT_BOOL, and
        /// leaving it untouched returns the value the control sent in.
        /// </summary>
        [PreserveSig, DispId(3)]
        void ValidateIdent([In, MarshalAs(UnmanagedType.BStr)] string identToValidate, [In, Out, MarshalAs(UnmanagedType.Struct)] ref object isValid);

        /// <summary>
        /// Works like isValid in ValidateIdent: a handler writes its answer into
        /// widgetHandlesAction, and that value goes back to the control.
        /// </summary>
        [PreserveSig, DispId(4)]
        void LookupBtnPressed([In, Out, MarshalAs(UnmanagedType.Struct)] ref object widgetHandlesAction);

        /// <summary>
        /// The state arrives as a byte, so handlers compare it with zero. The @ prefix lets the C#
        /// keyword checked serve as the parameter name.
        /// </summary>
        [PreserveSig, DispId(5)]
        void UseMultipleIdsChanged([In] byte @checked);

        /// <summary>
        /// ApiThreadStart and ApiThreadReturn have the same shape, one BSTR naming the thread type.
        /// </summary>
        [PreserveSig, DispId(6)]
        void ApiThreadStart([In, MarshalAs(UnmanagedType.BStr)] string apiThreadType);

        [PreserveSig, DispId(7)]
        void ApiThreadReturn([In, MarshalAs(UnmanagedType.BStr)] string apiThreadType);
    }

    /// <summary>
    /// ComVisible(false) keeps these delegates out of what COM sees of this assembly, while their
    /// signatures still mirror the source methods exactly.
    /// </summary>
    [ComVisible(false)]
    public delegate void _DLorraNexEvents_IdentifierChangedEventHandler([In, MarshalAs(UnmanagedType.SafeArray, SafeArraySubType = VarEnum.VT_VARIANT)] Array identifiers);

    [ComVisible(false)]
    public delegate void _DLorraNexEvents_ClearedWidgetEventHandler();

    /// <summary>
    /// With several handlers attached, all of them share the one ref argument, so each handler
    /// reads the isValid value the previous handler left, and the last value written is what the
    /// control gets back.
    /// </summary>
    [ComVisible(false)]
    public delegate void _DLorraNexEvents_ValidateIdentEventHandler([In, MarshalAs(UnmanagedType.BStr)] string identToValidate, [In, Out, MarshalAs(UnmanagedType.Struct)] ref object isValid);

    [ComVisible(false)]
    public delegate void _DLorraNexEvents_LookupBtnPressedEventHandler([In, Out, MarshalAs(UnmanagedType.Struct)] ref object widgetHandlesAction);

    [ComVisible(false)]
    public delegate void _DLorraNexEvents_UseMultipleIdsChangedEventHandler([In] byte @checked);

    [ComVisible(false)]
    public delegate void _DLorraNexEvents_ApiThreadStartEventHandler([In, MarshalAs(UnmanagedType.BStr)] string apiThreadType);

    [ComVisible(false)]
    public delegate void _DLorraNexEvents_ApiThreadReturnEventHandler([In, MarshalAs(UnmanagedType.BStr)] string apiThreadType);

    /// <summary>
    /// Managed view of the _DLorraNexEvents source interface, connected through
    /// _DLorraNexEvents_EventProvider.
    /// </summary>
    [ComEventInterface(typeof(_DLorraNexEvents), typeof(_DLorraNexEvents_EventProvider)), TypeLibType(TypeLibTypeFlags.FHidden), ComVisible(false)]
    public interface _DLorraNexEvents_Event {
        /// <summary>
        /// ComEventInterface names _DLorraNexEvents_EventProvider, so subscribing through this
        /// interface on the COM object sends each add and remove to that provider, typed by these
        /// delegates.
        /// </summary>
        event _DLorraNexEvents_IdentifierChangedEventHandler IdentifierChanged;
        event _DLorraNexEvents_ClearedWidgetEventHandler ClearedWidget;
        event _DLorraNexEvents_ValidateIdentEventHandler ValidateIdent;
        event _DLorraNexEvents_LookupBtnPressedEventHandler LookupBtnPressed;
        event _DLorraNexEvents_UseMultipleIdsChangedEventHandler UseMultipleIdsChanged;
        event _DLorraNexEvents_ApiThreadStartEventHandler ApiThreadStart;
        event _DLorraNexEvents_ApiThreadReturnEventHandler ApiThreadReturn;
    }

    /// <summary>
    /// Coclass interface of LorraNexClass: the widget control with its event source.
    /// </summary>
    [ComImport, Guid("1705C6EC-9CE9-4322-9795-39829AB6BD8E"), CoClass(typeof(LorraNexClass))]
    public interface LorraNex : _DLorraNex, _DLorraNexEvents_Event {
    }

    /// <summary>
    /// The events of the source interface on the coclass, forwarded by the runtime like its
    /// methods.
    /// </summary>
    public partial class LorraNexClass {
        /// <summary>
        /// The events are extern, so they have no managed body. Their delegate types match
        /// _DLorraNexEvents_Event one for one, so one handler fits either route.
        /// </summary>
        public virtual extern event _DLorraNexEvents_IdentifierChangedEventHandler IdentifierChanged;
        public virtual extern event _DLorraNexEvents_ClearedWidgetEventHandler ClearedWidget;
        public virtual extern event _DLorraNexEvents_ValidateIdentEventHandler ValidateIdent;
        public virtual extern event _DLorraNexEvents_LookupBtnPressedEventHandler LookupBtnPressed;
        public virtual extern event _DLorraNexEvents_UseMultipleIdsChangedEventHandler UseMultipleIdsChanged;
        public virtual extern event _DLorraNexEvents_ApiThreadStartEventHandler ApiThreadStart;
        public virtual extern event _DLorraNexEvents_ApiThreadReturnEventHandler ApiThreadReturn;
    }
}
