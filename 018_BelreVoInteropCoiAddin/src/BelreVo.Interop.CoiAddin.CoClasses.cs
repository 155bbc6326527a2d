/*
 * Declares the COM contract between managed code and an Office add-in component: two outgoing
 * event interfaces with matching delegate types, two classes exposing one shared list of dispatch
 * members, and an enum of paste, copy and cut triggers. OfficeAddinImplClass is a ComImport class
 * whose extern InternalCall methods have no managed body, so the runtime forwards each call to the
 * COM object created for its Guid. OfficeAddinClass repeats the same members with the same DispIds
 * but declares them partial, and it is not ComImport. Both classes name the same two event
 * interfaces as their event sources, in the same order.
 */
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace BelreVo.Interop.CoiAddin
{
    #region Interfaces

    /// <summary>
    /// Delegate shape for the OnRepurposedCommand event, and ComVisible(false) keeps it out of what
    /// COM sees. The ref object is marshalled as a VARIANT in both directions, so a value a handler
    /// assigns to cancelDefault is passed back to the code that raised the event.
    /// </summary>
    [ComVisible(false)]
    public delegate void
    _IOfficeAddinEvents_OnRepurposedCommandEventHandler(
    [In, MarshalAs(UnmanagedType.IDispatch)] object pRibbonControl,
    [In, Out, MarshalAs(UnmanagedType.Struct)] ref object cancelDefault);

    /// <summary>
    /// Values run from 0 to 5 in declaration order, so PreCopyEvent is 2. WordEventTrigger at the
    /// end of the file repeats the same names in the same order, so a cast between the two enums
    /// keeps the name.
    /// </summary>
    public enum __MIDL_IOfficeAddin_0001
    {
        PrePasteEvent,
        PostPasteEvent,
        PreCopyEvent,
        PostCopyEvent,
        PreCutEvent,
        PostCutEvent,
    }

    /// <summary>
    /// A sink implements this interface to be called back. Because it is dual and dispatchable, a
    /// caller can reach it through IDispatch by the DispIds below or through the vtable, which
    /// follows declaration order.
    /// </summary>
    [ComImport,
    Guid("28350EA7-B293-4460-9E95-36E0C75651C7"), TypeLibType(TypeLibTypeFlags.FDual | TypeLibTypeFlags.FDispatchable)]
    public interface _IOfficeAddinEvents
    {
        /// <summary>
        /// DispId 1. The ribbon control arrives as IDispatch, so its members can only be reached by
        /// late binding.
        /// </summary>
        [DispId(1), MethodImpl(MethodImplOptions.InternalCall)]
        void OnCoiButtonClicked([In, MarshalAs(UnmanagedType.IDispatch)] object pRibbonControl);

        /// <summary>
        /// Same signature as the delegate above. cancelDefault is an in/out VARIANT, and whatever
        /// it holds when the call returns is what the caller sees.
        /// </summary>
        [DispId(2), MethodImpl(MethodImplOptions.InternalCall)]
        void OnRepurposedCommand(
            [In, MarshalAs(UnmanagedType.IDispatch)] object pRibbonControl,
            [In, Out, MarshalAs(UnmanagedType.Struct)] ref object cancelDefault);

        /// <summary>
        /// The trigger crosses as its enum value. ComAliasName only records a type name in metadata
        /// and does not change how the value is marshalled.
        /// </summary>
        [DispId(3), MethodImpl(MethodImplOptions.InternalCall)]
        void OnWordCommandEvent([In, ComAliasName("BelreVo.Interop.CoiAddin.WordEventTrigger")] WordEventTrigger trigger);
    }

    /// <summary>
    /// Delegate matching OnWordCommandEvent. It takes the same WordEventTrigger value, and it is
    /// hidden from COM in the same way as the other delegates.
    /// </summary>
    [ComVisible(false)]
    public delegate void
    _IOfficeAddinEvents_OnWordCommandEventEventHandler(
        [In, ComAliasName("BelreVo.Interop.CoiAddin.WordEventTrigger")] WordEventTrigger trigger);

    /// <summary>
    /// Delegate matching OnCoiButtonClicked, with the control passed as IDispatch exactly as in the
    /// interface method.
    /// </summary>
    [ComVisible(false)]
    public delegate void
    _IOfficeAddinEvents_OnCoiButtonClickedEventHandler(
        [In, MarshalAs(UnmanagedType.IDispatch)] object pRibbonControl);

    /// <summary>
    /// Second outgoing interface. Unlike the first, its single callback returns a value to the
    /// source instead of void.
    /// </summary>
    [ComImport]
    [TypeLibType(TypeLibTypeFlags.FDual | TypeLibTypeFlags.FDispatchable)]
    [Guid("E3E8180F-C5B1-47C2-8BA2-EEA58467310D")]
    public interface _IOfficeAddinMenuEvents
    {
        /// <summary>
        /// The icon identifier crosses as a BSTR, and the picture comes back as an IPictureDisp
        /// interface pointer. A null return reaches the caller as a null pointer.
        /// </summary>
        [DispId(1), MethodImpl(MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.Interface)]
        [return: ComAliasName("stdole.IPictureDisp")]
        stdole.IPictureDisp OnLoadImages([In, MarshalAs(UnmanagedType.BStr)] string iconNumber);
    }


    /// <summary>
    /// Delegate matching OnLoadImages. It has the same return marshalling, so a handler's picture
    /// goes back as IPictureDisp.
    /// </summary>
    [ComVisible(false)]
    [return: MarshalAs(UnmanagedType.Interface)]
    [return: ComAliasName("stdole.IPictureDisp")]
    public delegate stdole.IPictureDisp _IOfficeAddinMenuEvents_OnLoadImagesEventHandler([In, MarshalAs(UnmanagedType.BStr)] string iconNumber);
    #endregion

    #region CoClasses
    [ComImport]
    [ComSourceInterfaces("BelreVo.Interop.CoiAddin._IOfficeAddinEvents\0BelreVo.Interop.CoiAddin._IOfficeAddinMenuEvents\0\0")]
    [ClassInterface(ClassInterfaceType.None)]
    [Guid("9353FFB0-64CD-433F-948E-28E0A513D1C9"), TypeLibType(TypeLibTypeFlags.FCanCreate)]
    public partial class OfficeAddinImplClass : IOfficeAddin, OfficeAddinImpl, _IOfficeAddinEvents_Event, _IOfficeAddinMenuEvents_Event
    {
        /// <summary>
        /// Each extern InternalCall method here has no managed body. Calling it runs no managed
        /// code, and the call goes to the COM object this ComImport class wraps.
        /// </summary>
        [DispId(1), MethodImpl(MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.Interface)]
        public virtual extern ICoiDirector GetCoiDirector();

        /// <summary>
        /// Because flipVal is [Optional] with no default, a C# caller may omit it. The compiler
        /// then passes default(bool), which is false.
        /// </summary>
        [DispId(2), MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void CoiButtonClicked([In, MarshalAs(UnmanagedType.IDispatch)] object pRibbonControl, [In, Optional] bool flipVal);

        /// <summary>
        /// The image id is marshalled as a BSTR, and the result is an IPictureDisp pointer in the
        /// same way as OnLoadImages.
        /// </summary>
        [DispId(3), MethodImpl(MethodImplOptions.InternalCall)]
        [return: ComAliasName("stdole.IPictureDisp")]
        [return: MarshalAs(UnmanagedType.Interface)]
        public virtual extern stdole.IPictureDisp CoiLoadOffice12Images(
            [In, MarshalAs(UnmanagedType.BStr)] string pImgId);

        /// <summary>
        /// pRibbonUI is passed as an IDispatch. It uses the same marshalling as the control
        /// arguments of the other members.
        /// </summary>
        [DispId(4), MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void CoiOnRibbonLoad([In, MarshalAs(UnmanagedType.IDispatch)] object pRibbonUI);

        /// <summary>
        /// cancelDefault is an in/out VARIANT, as in OnRepurposedCommand, so the COM object's
        /// change to it is visible to the managed caller after return.
        /// </summary>
        [DispId(5), MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void RepurposedCommandHandler(
            [In, MarshalAs(UnmanagedType.IDispatch)] object pRibbonControl,
            [In, Out, MarshalAs(UnmanagedType.Struct)] ref object cancelDefault);

        [DispId(6), MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern int GetOfficeVersion();

        /// <summary>
        /// From here the DispIds jump from 6 to 0x60020006, then rise by one per method up to
        /// 0x60020017. A caller invoking by id must use exactly these values, and OfficeAddinClass
        /// repeats them member for member.
        /// </summary>
        [DispId(0x60020006), MethodImpl(MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern string GetDescription([In, MarshalAs(UnmanagedType.IDispatch)] object pControl);

        [DispId(0x60020007), MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern bool GetEnabled([In, MarshalAs(UnmanagedType.IDispatch)] object pControl);

        [DispId(0x60020008), MethodImpl(MethodImplOptions.InternalCall)]
        [return: ComAliasName("stdole.IPictureDisp")]
        [return: MarshalAs(UnmanagedType.Interface)]
        public virtual extern stdole.IPictureDisp GetImage([In, MarshalAs(UnmanagedType.IDispatch)] object pControl);

        [DispId(0x60020009), MethodImpl(MethodImplOptions.InternalCall)]
        [return: ComAliasName("stdole.IPictureDisp")]
        [return: MarshalAs(UnmanagedType.Interface)]
        public virtual extern stdole.IPictureDisp GetColorSwatch([In, MarshalAs(UnmanagedType.IDispatch)] object pControl);

        [DispId(0x6002000a), MethodImpl(MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern string GetImageMso([In, MarshalAs(UnmanagedType.IDispatch)] object pControl);

        [DispId(0x6002000b), MethodImpl(MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern string GetKeytip([In, MarshalAs(UnmanagedType.IDispatch)] object pControl);

        [DispId(0x6002000c), MethodImpl(MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern string GetLabel([In, MarshalAs(UnmanagedType.IDispatch)] object pControl);

        [DispId(0x6002000d), MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern bool GetPressed([In, MarshalAs(UnmanagedType.IDispatch)] object pControl);

        /// <summary>
        /// Takes its control under the name pRibbonControl rather than pControl, but the
        /// marshalling as IDispatch is identical.
        /// </summary>
        [DispId(0x6002000e), MethodImpl(MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern string GetScreentip([In, MarshalAs(UnmanagedType.IDispatch)] object pRibbonControl);

        [DispId(0x6002000f), MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern bool GetShowImage([In, MarshalAs(UnmanagedType.IDispatch)] object pControl);

        [DispId(0x60020010), MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern bool GetShowLabel([In, MarshalAs(UnmanagedType.IDispatch)] object pControl);

        [DispId(0x60020011), MethodImpl(MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern string GetSupertip([In, MarshalAs(UnmanagedType.IDispatch)] object pControl);

        [DispId(0x60020012), MethodImpl(MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern string GetText([In, MarshalAs(UnmanagedType.IDispatch)] object pControl);

        [DispId(0x60020013), MethodImpl(MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern string GetTitle([In, MarshalAs(UnmanagedType.IDispatch)] object pControl);

        [DispId(0x60020014), MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern bool GetVisible([In, MarshalAs(UnmanagedType.IDispatch)] object pControl);

        [DispId(0x60020015), MethodImpl(MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern string GetContent([In, MarshalAs(UnmanagedType.IDispatch)] object pControl);

        /// <summary>
        /// Takes the same WordEventTrigger used by OnWordCommandEvent, so a value such as
        /// PostPasteEvent (1) passes through unchanged.
        /// </summary>
        [DispId(0x60020016), MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void WordCommandEventTrigger(
            [In, ComAliasName("BelreVo.Interop.CoiAddin.WordEventTrigger")] WordEventTrigger trigger);

        /// <summary>
        /// The factory comes back only as an IDispatch object. To use it, a caller needs late
        /// binding or a cast to an interface the object supports.
        /// </summary>
        [DispId(0x60020017), MethodImpl(MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.IDispatch)]
        public virtual extern object GetCustomTaskPaneFactory();
    }

    [ClassInterface(ClassInterfaceType.None)]
    [Guid("0B623463-D435-4E36-93A8-26DF0B1F98AF"), TypeLibType(TypeLibTypeFlags.FCanCreate)]
    [ComSourceInterfaces("BelreVo.Interop.CoiAddin._IOfficeAddinEvents\0BelreVo.Interop.CoiAddin._IOfficeAddinMenuEvents\0\0")]
    public partial class OfficeAddinClass : IOfficeAddin, OfficeAddin, _IOfficeAddinEvents_Event, _IOfficeAddinMenuEvents_Event
    {
        /// <summary>
        /// This member is declared partial, but its DispId and marshalling are identical to those
        /// in OfficeAddinImplClass. A dispatch call with id 1 therefore names the same-named member
        /// in either class.
        /// </summary>
        [DispId(1)]
        [return: MarshalAs(UnmanagedType.Interface)]
        public virtual partial ICoiDirector GetCoiDirector();

        /// <summary>
        /// flipVal works as in the Impl class: when a C# caller omits it, the value passed is
        /// false.
        /// </summary>
        [DispId(2)]
        public virtual partial void CoiButtonClicked([In, MarshalAs(UnmanagedType.IDispatch)] object pRibbonControl, [In, Optional] bool flipVal);

        [DispId(3)]
        [return: ComAliasName("stdole.IPictureDisp")]
        [return: MarshalAs(UnmanagedType.Interface)]
        public virtual partial stdole.IPictureDisp CoiLoadOffice12Images(
            [In, MarshalAs(UnmanagedType.BStr)] string pImgId);

        [DispId(4)]
        public virtual partial void CoiOnRibbonLoad([In, MarshalAs(UnmanagedType.IDispatch)] object pRibbonUI);

        /// <summary>
        /// This member has the same in/out VARIANT cancelDefault as the extern version. Any value
        /// written to it during the call is handed back to the caller.
        /// </summary>
        [DispId(5)]
        public virtual partial void RepurposedCommandHandler(
            [In, MarshalAs(UnmanagedType.IDispatch)] object pRibbonControl,
            [In, Out, MarshalAs(UnmanagedType.Struct)] ref object cancelDefault);

        [DispId(6)]
        public virtual partial int GetOfficeVersion();

        /// <summary>
        /// The ids from 0x60020006 through 0x60020017 match the Impl class one for one. Changing
        /// any id in one class without the other would make the same dispatch id name different
        /// members.
        /// </summary>
        [DispId(0x60020006)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual partial string GetDescription([In, MarshalAs(UnmanagedType.IDispatch)] object pControl);

        [DispId(0x60020007)]
        public virtual partial bool GetEnabled([In, MarshalAs(UnmanagedType.IDispatch)] object pControl);

        [DispId(0x60020008)]
        [return: MarshalAs(UnmanagedType.Interface)]
        [return: ComAliasName("stdole.IPictureDisp")]
        public virtual partial stdole.IPictureDisp GetImage([In, MarshalAs(UnmanagedType.IDispatch)] object pControl);

        [DispId(0x60020009)]
        [return: MarshalAs(UnmanagedType.Interface)]
        [return: ComAliasName("stdole.IPictureDisp")]
        public virtual partial stdole.IPictureDisp GetColorSwatch([In, MarshalAs(UnmanagedType.IDispatch)] object pControl);

        [DispId(0x6002000a)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual partial string GetImageMso([In, MarshalAs(UnmanagedType.IDispatch)] object pControl);

        [DispId(0x6002000b)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual partial string GetKeytip([In, MarshalAs(UnmanagedType.IDispatch)] object pControl);

        [DispId(0x6002000c)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual partial string GetLabel([In, MarshalAs(UnmanagedType.IDispatch)] object pControl);

        [DispId(0x6002000d)]
        public virtual partial bool GetPressed([In, MarshalAs(UnmanagedType.IDispatch)] object pControl);

        [DispId(0x6002000e)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual partial string GetScreentip([In, MarshalAs(UnmanagedType.IDispatch)] object pRibbonControl);

        [DispId(0x6002000f)]
        public virtual partial bool GetShowImage([In, MarshalAs(UnmanagedType.IDispatch)] object pControl);

        [DispId(0x60020010)]
        public virtual partial bool GetShowLabel([In, MarshalAs(UnmanagedType.IDispatch)] object pControl);

        [DispId(0x60020011)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual partial string GetSupertip([In, MarshalAs(UnmanagedType.IDispatch)] object pControl);

        [DispId(0x60020012)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual partial string GetText([In, MarshalAs(UnmanagedType.IDispatch)] object pControl);

        [DispId(0x60020013)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual partial string GetTitle([In, MarshalAs(UnmanagedType.IDispatch)] object pControl);

        [DispId(0x60020014)]
        public virtual partial bool GetVisible([In, MarshalAs(UnmanagedType.IDispatch)] object pControl);

        [DispId(0x60020015)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual partial string GetContent([In, MarshalAs(UnmanagedType.IDispatch)] object pControl);

        /// <summary>
        /// Takes the enum under the same alias as the event method, so both directions use one type
        /// for the trigger.
        /// </summary>
        [DispId(0x60020016)]
        public virtual partial void WordCommandEventTrigger([In, ComAliasName("BelreVo.Interop.CoiAddin.WordEventTrigger")] WordEventTrigger trigger);

        /// <summary>
        /// Last DispId in the sequence. The return is a bare IDispatch object, as in the Impl
        /// class.
        /// </summary>
        [DispId(0x60020017)]
        [return: MarshalAs(UnmanagedType.IDispatch)]
        public virtual partial object GetCustomTaskPaneFactory();
    }

    #endregion

    
/// <summary>
/// This is the type named by every ComAliasName attribute above. Its values are 0 to 5, so
/// PostCutEvent is 5.
/// </summary>
public enum WordEventTrigger
{
	/// <summary>
	/// The order of these members fixes their numeric values. Reordering them would change the
	/// numbers that cross the COM boundary.
	/// </summary>
	PrePasteEvent,
	PostPasteEvent,
	PreCopyEvent,
	PostCopyEvent,
	PreCutEvent,
	PostCutEvent
}
}
