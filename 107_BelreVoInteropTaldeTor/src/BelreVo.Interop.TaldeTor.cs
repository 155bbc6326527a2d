/*
 * Declares the COM interop contract for a native component: two dual interfaces, ITaldeTor and its
 * extension ITaldeTor2, through which callers start update work and query state; a dispatch-only
 * event interface the component calls back on; and a managed coclass that exposes the interfaces
 * and names the event interface as its source. A delegate is declared for each event, and enums
 * carry integer values across the boundary. DispIds, declaration order and enum values all have to
 * match the native type library, so none of them can be changed on the managed side alone.
 */
namespace BelreVo.Interop.TaldeTor
{
    using System;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;

    /// <summary>
    /// ITaldeTor2 redeclares all six ITaldeTor members with the same DispIds so late-bound callers
    /// reach them through this interface too; changing any DispId here breaks dispatch against the
    /// native object.
    /// </summary>
    [Guid("98501849-EE30-4B59-BA17-90EDED7AD1A5"), TypeLibType(TypeLibTypeFlags.FDual | TypeLibTypeFlags.FDispatchable), ComImport]
    public interface ITaldeTor2 : ITaldeTor
    {
        #region ITaldeTor Members

        /// <summary>
        /// A COM interop interface takes its vtable layout only from the members it declares
        /// itself, not from the inherited ITaldeTor. Members one to six must therefore stay first
        /// and in this order, ahead of seven to twelve, or early-bound calls land in the wrong
        /// slot.
        /// </summary>
        [DispId(1)]
        void StartUpdateThread();

        [DispId(2)]
        void Update();
        
        [DispId(3)]
        void RemoveOldVersions();
        
        [DispId(4)]
        bool CheckStartup([In] int pid);
        
        [DispId(5)]
        void Shutdown();
        
        [DispId(6)]
        OC_STATE CheckStatus();

        #endregion

        /// <summary>
        /// The result arrives as an integer and is read through RETIREMENT_STATUS's implicit
        /// numbering, so that numbering must match the native side.
        /// </summary>
        [DispId(7)]
        RETIREMENT_STATUS CheckRetirement(bool doWebCheck);
        
        /// <summary>
        /// The native side allocates the BSTR. The marshaler turns it into a managed string and
        /// frees it, so callers only ever get the string.
        /// </summary>
        [DispId(8)]
        void GetLatestMSIPath([MarshalAs(UnmanagedType.BStr)] out string fullpath);
        
        [DispId(9)]
        void RetirementUpdate();

        [DispId(10)]
        bool UserCanRunUpdate();

        [DispId(11)]
        void StartUpdateDialog();
        
        /// <summary>
        /// The reason crosses as its integer value: TIME is 0, FORCE_UPDATE is 1 and
        /// RETIREMENT_UPDATE is 2.
        /// </summary>
        [DispId(12)]
        void StartUpdateThread2([In] UPDATE_THREAD_REASON reason);
    }

    /// <summary>
    /// Dispatch-only, so the source reaches each sink method through IDispatch::Invoke by DispId,
    /// and method order does not matter here. PreserveSig keeps the signatures as declared, with no
    /// HRESULT wrapping. The InternalCall and Runtime settings let the runtime supply the call
    /// stubs.
    /// </summary>
    [InterfaceType(ComInterfaceType.InterfaceIsIDispatch), Guid("544E8772-C5CA-4715-A93B-C8FCF5BA7887"), TypeLibType(TypeLibTypeFlags.FDispatchable), ComImport]
    public interface ITaldeTorEvents
    {
        /// <summary>
        /// The message comes in as a BSTR and is marshaled to a managed string before the handler
        /// sees it.
        /// </summary>
        [DispId(1), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), PreserveSig]
        void OnError([MarshalAs(UnmanagedType.BStr)] string ErrorMessage);
        
        [DispId(2), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), PreserveSig]
        void OnInfo([MarshalAs(UnmanagedType.BStr)] string InfoMessage);
        
        [DispId(3), PreserveSig, MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        void OnWarning([MarshalAs(UnmanagedType.BStr)] string WarnMessage);
        
        [DispId(4), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), PreserveSig]
        void OnUpdateComplete();
        
        [DispId(5), PreserveSig, MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        void OnConfigDownloadStarted();
        
        [DispId(6), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), PreserveSig]
        void OnConfigDownloadComplete();
        
        [DispId(7), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), PreserveSig]
        void OnPatchDownloadStarted();
        
        [DispId(8), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), PreserveSig]
        void OnPatchDownloadComplete();
        
        [DispId(9), PreserveSig, MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        void OnOCUpdateReady();
        
        [DispId(10), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), PreserveSig]
        void OnMsiDownloadStarted();
        
        [DispId(11), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), PreserveSig]
        void OnMsiDownloadComplete();
        
        [DispId(12), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), PreserveSig]
        void OnUpdateFailed();
        
        [DispId(13), PreserveSig, MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        void OnNoUpdate();
    }

    [Guid("345823FE-A9F7-47E6-8086-C25ED8066950"), ClassInterface(ClassInterfaceType.None), ComSourceInterfaces("BelreVo.Interop.TaldeTor.ITaldeTorEvents\0\0"), TypeLibType(TypeLibTypeFlags.FCanCreate)]
    public partial class TaldeTorCoClassClass : ITaldeTor, TaldeTorCoClass, ITaldeTorEvents_Event, ITaldeTor2
    {
        #region ITaldeTor Members

        /// <summary>
        /// ClassInterfaceType.None means no generated class interface, so COM clients see only the
        /// listed interfaces. ComSourceInterfaces takes a null-separated list of names ending in
        /// two nulls, which makes ITaldeTorEvents the outgoing event interface.
        /// </summary>
        [DispId(1)]
        public virtual partial void StartUpdateThread();
        
        [DispId(2)]
        public virtual partial void Update();
        
        [DispId(3)]
        public virtual partial void RemoveOldVersions();
        
        [DispId(4)]
        public virtual partial bool CheckStartup([In] int pid);
        
        [DispId(5)]
        public virtual partial void Shutdown();
        
        [DispId(6)]
        public virtual partial OC_STATE CheckStatus();

        #endregion

        #region ITaldeTor2 Members

        /// <summary>
        /// These explicit implementations exist because ITaldeTor2 redeclares the base members;
        /// both paths route to the same methods.
        /// </summary>
        void ITaldeTor2.StartUpdateThread() => StartUpdateThread();
        
        /// <summary>
        /// The targets are virtual, so an override in a derived class is reached the same way
        /// whether the call comes in through ITaldeTor or through ITaldeTor2.
        /// </summary>
        void ITaldeTor2.Update() => Update();
        
        void ITaldeTor2.RemoveOldVersions() => RemoveOldVersions();
        
        /// <summary>
        /// The pid goes through unchanged.
        /// </summary>
        bool ITaldeTor2.CheckStartup([In] int pid) => CheckStartup(pid);
        
        void ITaldeTor2.Shutdown() => Shutdown();
        
        OC_STATE ITaldeTor2.CheckStatus() => CheckStatus();

        #endregion

        /// <summary>
        /// These members implement ITaldeTor2's members seven to twelve implicitly, by matching
        /// name and signature.
        /// </summary>
        public virtual partial RETIREMENT_STATUS CheckRetirement(bool doWebCheck);
        
        public virtual partial void GetLatestMSIPath([MarshalAs(UnmanagedType.BStr)] out string fullpath);
        
        public virtual partial void RetirementUpdate();
        
        public virtual partial bool UserCanRunUpdate();
        
        public virtual partial void StartUpdateDialog();
        
        public virtual partial void StartUpdateThread2([In] UPDATE_THREAD_REASON reason);
    }

    /// <summary>
    /// Each of the thirteen delegates matches the signature of one ITaldeTorEvents method.
    /// ComVisible(false) keeps them out of any exported type library.
    /// </summary>
    [ComVisible(false)]
    public delegate void ITaldeTorEvents_OnConfigDownloadCompleteEventHandler();

    [ComVisible(false)]
    public delegate void ITaldeTorEvents_OnConfigDownloadStartedEventHandler();

    /// <summary>
    /// The string parameter uses the same BStr marshaling as the OnError event method.
    /// </summary>
    [ComVisible(false)]
    public delegate void ITaldeTorEvents_OnErrorEventHandler([MarshalAs(UnmanagedType.BStr)] string ErrorMessage);

    [ComVisible(false)]
    public delegate void ITaldeTorEvents_OnInfoEventHandler([MarshalAs(UnmanagedType.BStr)] string InfoMessage);

    [ComVisible(false)]
    public delegate void ITaldeTorEvents_OnMsiDownloadCompleteEventHandler();

    [ComVisible(false)]
    public delegate void ITaldeTorEvents_OnMsiDownloadStartedEventHandler();

    [ComVisible(false)]
    public delegate void ITaldeTorEvents_OnNoUpdateEventHandler();

    [ComVisible(false)]
    public delegate void ITaldeTorEvents_OnOCUpdateReadyEventHandler();

    [ComVisible(false)]
    public delegate void ITaldeTorEvents_OnPatchDownloadCompleteEventHandler();

    [ComVisible(false)]
    public delegate void ITaldeTorEvents_OnPatchDownloadStartedEventHandler();

    [ComVisible(false)]
    public delegate void ITaldeTorEvents_OnUpdateCompleteEventHandler();

    [ComVisible(false)]
    public delegate void ITaldeTorEvents_OnUpdateFailedEventHandler();

    /// <summary>
    /// The parameter name differs from the other message handlers, but only the position and the
    /// BStr type matter to the marshaler.
    /// </summary>
    [ComVisible(false)]
    public delegate void ITaldeTorEvents_OnWarningEventHandler([MarshalAs(UnmanagedType.BStr)] string WarnMessage);

    /// <summary>
    /// Base interface; its DispIds one to six are shared with ITaldeTor2 and the coclass, so all
    /// three must change together.
    /// </summary>
    [Guid("5A813317-E0D0-4B1C-A661-A992C9444A96"), ComImport, TypeLibType(TypeLibTypeFlags.FDual | TypeLibTypeFlags.FDispatchable)]
    public interface ITaldeTor
    {
        /// <summary>
        /// Early-bound callers use vtable slots in this declaration order, and late-bound callers
        /// use the DispIds, so both must be kept.
        /// </summary>
        [DispId(1)]
        void StartUpdateThread();
        [DispId(2)]
        void Update();
        [DispId(3)]
        void RemoveOldVersions();
        [DispId(4)]
        bool CheckStartup([In] int pid);
        [DispId(5)]
        void Shutdown();
        [DispId(6)]
        OC_STATE CheckStatus();
    }

    /// <summary>
    /// The values are explicit because native code returns them as integers; a return of 7, for
    /// example, maps to OCSTATE_ERROR. A value outside 0 to 7 still converts without error but
    /// matches no named member.
    /// </summary>
    public enum OC_STATE
    {
        OCSTATE_DISABLED = 0,
        OCSTATE_GOOD = 1,
        OCSTATE_DOWNLOADING = 2,
        OCSTATE_OVERLAY_DOWNLOADING = 3,
        OCSTATE_MSI_DOWNLOADING = 4,
        OCSTATE_PENDING_UPGRADE_OVERLAY = 5,
        OCSTATE_PENDING_UPGRADE_MSI = 6,
        OCSTATE_ERROR = 7
    }

    public enum RETIREMENT_STATUS
    {
        /// <summary>
        /// The numbering is implicit: RETIRED is 0, RETIRED_ALLOW 1, NOT_RETIRED 2 and SOON_RETIRED
        /// 3. Inserting or reordering a member shifts every value after it.
        /// </summary>
        RETIRED,
        RETIRED_ALLOW,
        NOT_RETIRED,
        /// <summary>
        /// SOON_RETIRED and WARNED share the value 3, so a switch cannot have a case for both, and
        /// formatting 3 as text may give either name.
        /// </summary>
        SOON_RETIRED,
        // The name 023's OneNote add-in gives a version warned of its coming retirement.
        WARNED = SOON_RETIRED
    }

    public enum UPDATE_THREAD_REASON
    {
        /// <summary>
        /// TIME is 0. New members belong at the end so the existing values keep their meaning on
        /// the native side.
        /// </summary>
        TIME,
        FORCE_UPDATE,
        RETIREMENT_UPDATE
    }

}
