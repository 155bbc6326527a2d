/*
 * Receives callbacks through the ITaldeTorEvents interface and passes each one to the delegate
 * stored in its matching public field. Three callbacks (OnError, OnInfo, OnWarning) pass a string
 * through, and the other ten take no arguments. Each method checks only its own field and does
 * nothing when that field is null, so a callback reaches code only if someone has assigned that
 * field. Warning 1591 (missing XML doc comments on public members) is switched off for the whole
 * file and turned back on after the namespace.
 */
#pragma warning disable 1591

namespace BelreVo.Interop.TaldeTor {
    using System.Runtime.InteropServices;
    
    
    /// <summary>
    /// ClassInterfaceType.None gives COM callers no class interface, so they see the object only
    /// through the interfaces it implements. FHidden marks the type as hidden in type-library
    /// browsers.
    /// </summary>
    [System.Runtime.InteropServices.ClassInterfaceAttribute(System.Runtime.InteropServices.ClassInterfaceType.None)]
    [System.Runtime.InteropServices.TypeLibTypeAttribute(System.Runtime.InteropServices.TypeLibTypeFlags.FHidden)]
    public sealed class ITaldeTorEvents_SinkHelper : ITaldeTorEvents {
        
        /// <summary>
        /// These delegate fields are public, so any code holding the instance can assign, combine
        /// or clear them at any time. Each field serves exactly one callback method below.
        /// </summary>
        public BelreVo.Interop.TaldeTor.ITaldeTorEvents_OnErrorEventHandler m_OnErrorDelegate;
        
        public BelreVo.Interop.TaldeTor.ITaldeTorEvents_OnInfoEventHandler m_OnInfoDelegate;
        
        public BelreVo.Interop.TaldeTor.ITaldeTorEvents_OnWarningEventHandler m_OnWarningDelegate;
        
        public BelreVo.Interop.TaldeTor.ITaldeTorEvents_OnUpdateCompleteEventHandler m_OnUpdateCompleteDelegate;
        
        public BelreVo.Interop.TaldeTor.ITaldeTorEvents_OnConfigDownloadStartedEventHandler m_OnConfigDownloadStartedDelegate;
        
        public BelreVo.Interop.TaldeTor.ITaldeTorEvents_OnConfigDownloadCompleteEventHandler m_OnConfigDownloadCompleteDelegate;
        
        public BelreVo.Interop.TaldeTor.ITaldeTorEvents_OnPatchDownloadStartedEventHandler m_OnPatchDownloadStartedDelegate;
        
        public BelreVo.Interop.TaldeTor.ITaldeTorEvents_OnPatchDownloadCompleteEventHandler m_OnPatchDownloadCompleteDelegate;
        
        public BelreVo.Interop.TaldeTor.ITaldeTorEvents_OnOCUpdateReadyEventHandler m_OnOCUpdateReadyDelegate;
        
        public BelreVo.Interop.TaldeTor.ITaldeTorEvents_OnMsiDownloadStartedEventHandler m_OnMsiDownloadStartedDelegate;
        
        public BelreVo.Interop.TaldeTor.ITaldeTorEvents_OnMsiDownloadCompleteEventHandler m_OnMsiDownloadCompleteDelegate;
        
        public BelreVo.Interop.TaldeTor.ITaldeTorEvents_OnUpdateFailedEventHandler m_OnUpdateFailedDelegate;
        
        public BelreVo.Interop.TaldeTor.ITaldeTorEvents_OnNoUpdateEventHandler m_OnNoUpdateDelegate;
        
        /// <summary>
        /// Starts at zero in the constructor. No method in this class reads or changes it.
        /// </summary>
        public int m_dwCookie;
        
        /// <summary>
        /// Calling a delegate runs every handler combined into it, in the order they were added. An
        /// exception thrown by a handler skips the rest of that list and passes back to whoever
        /// called OnError.
        /// </summary>
        public void OnError(string a) {
            if ((this.m_OnErrorDelegate != null)) {
                this.m_OnErrorDelegate(a);
                return;
            }
        }
        
        public void OnInfo(string a) {
            if ((this.m_OnInfoDelegate != null)) {
                this.m_OnInfoDelegate(a);
                return;
            }
        }
        
        public void OnWarning(string a) {
            if ((this.m_OnWarningDelegate != null)) {
                this.m_OnWarningDelegate(a);
                return;
            }
        }
        
        /// <summary>
        /// Works the same way as the string callbacks, but passes no arguments. With no handler
        /// assigned, the call returns without doing anything.
        /// </summary>
        public void OnUpdateComplete() {
            if ((this.m_OnUpdateCompleteDelegate != null)) {
                this.m_OnUpdateCompleteDelegate();
                return;
            }
        }
        
        public void OnConfigDownloadStarted() {
            if ((this.m_OnConfigDownloadStartedDelegate != null)) {
                this.m_OnConfigDownloadStartedDelegate();
                return;
            }
        }
        
        public void OnConfigDownloadComplete() {
            if ((this.m_OnConfigDownloadCompleteDelegate != null)) {
                this.m_OnConfigDownloadCompleteDelegate();
                return;
            }
        }
        
        public void OnPatchDownloadStarted() {
            if ((this.m_OnPatchDownloadStartedDelegate != null)) {
                this.m_OnPatchDownloadStartedDelegate();
                return;
            }
        }
        
        public void OnPatchDownloadComplete() {
            if ((this.m_OnPatchDownloadCompleteDelegate != null)) {
                this.m_OnPatchDownloadCompleteDelegate();
                return;
            }
        }
        
        public void OnOCUpdateReady() {
            if ((this.m_OnOCUpdateReadyDelegate != null)) {
                this.m_OnOCUpdateReadyDelegate();
                return;
            }
        }
        
        public void OnMsiDownloadStarted() {
            if ((this.m_OnMsiDownloadStartedDelegate != null)) {
                this.m_OnMsiDownloadStartedDelegate();
                return;
            }
        }
        
        public void OnMsiDownloadComplete() {
            if ((this.m_OnMsiDownloadCompleteDelegate != null)) {
                this.m_OnMsiDownloadCompleteDelegate();
                return;
            }
        }
        
        public void OnUpdateFailed() {
            if ((this.m_OnUpdateFailedDelegate != null)) {
                this.m_OnUpdateFailedDelegate();
                return;
            }
        }
        
        /// <summary>
        /// This is the last callback. Like the others, a null field turns the call into a no-op.
        /// </summary>
        public void OnNoUpdate() {
            if ((this.m_OnNoUpdateDelegate != null)) {
                this.m_OnNoUpdateDelegate();
                return;
            }
        }
        
        /// <summary>
        /// Because the constructor is internal, only code in this assembly can create an instance.
        /// Fields already default to null and zero, so these assignments only state the starting
        /// state: no handlers attached and the integer at zero.
        /// </summary>
        internal ITaldeTorEvents_SinkHelper() {
            this.m_dwCookie = 0;
            this.m_OnErrorDelegate = null;
            this.m_OnInfoDelegate = null;
            this.m_OnWarningDelegate = null;
            this.m_OnUpdateCompleteDelegate = null;
            this.m_OnConfigDownloadStartedDelegate = null;
            this.m_OnConfigDownloadCompleteDelegate = null;
            this.m_OnPatchDownloadStartedDelegate = null;
            this.m_OnPatchDownloadCompleteDelegate = null;
            this.m_OnOCUpdateReadyDelegate = null;
            this.m_OnMsiDownloadStartedDelegate = null;
            this.m_OnMsiDownloadCompleteDelegate = null;
            this.m_OnUpdateFailedDelegate = null;
            this.m_OnNoUpdateDelegate = null;
        }
    }
}
#pragma warning restore 1591
