/*
 * Gives the update coclass its event surface for managed callers. ITaldeTorEvents_Event lists the
 * thirteen events of the source interface. Its ComEventInterface attribute names
 * ITaldeTorEvents_EventProvider as the type the runtime uses to connect handlers when the object
 * is reached through COM. TaldeTorCoClass joins those events with ITaldeTor, and its CoClass
 * attribute makes new TaldeTorCoClass() create a TaldeTorCoClassClass. The provider hands each
 * attached or detached handler to its add_ or remove_ method, and its Finalize disconnects its
 * sinks and drops the connection point under its own lock.
 */
namespace BelreVo.Interop.TaldeTor
{
    using System.Runtime.InteropServices;

    /// <summary>
    /// Managed view of the ITaldeTorEvents source interface, connected through
    /// ITaldeTorEvents_EventProvider.
    /// </summary>
    [ComEventInterface(typeof(ITaldeTorEvents), typeof(ITaldeTorEvents_EventProvider)), TypeLibType(TypeLibTypeFlags.FHidden), ComVisible(false)]
    public interface ITaldeTorEvents_Event
    {
        /// <summary>
        /// Each event takes its own delegate type, so a handler for one event cannot be attached to
        /// another by mistake; attaching through this interface goes through the provider's
        /// explicit accessors, not the class's fields.
        /// </summary>
        event ITaldeTorEvents_OnErrorEventHandler OnError;
        event ITaldeTorEvents_OnInfoEventHandler OnInfo;
        event ITaldeTorEvents_OnWarningEventHandler OnWarning;
        event ITaldeTorEvents_OnUpdateCompleteEventHandler OnUpdateComplete;
        event ITaldeTorEvents_OnConfigDownloadStartedEventHandler OnConfigDownloadStarted;
        event ITaldeTorEvents_OnConfigDownloadCompleteEventHandler OnConfigDownloadComplete;
        event ITaldeTorEvents_OnPatchDownloadStartedEventHandler OnPatchDownloadStarted;
        event ITaldeTorEvents_OnPatchDownloadCompleteEventHandler OnPatchDownloadComplete;
        event ITaldeTorEvents_OnOCUpdateReadyEventHandler OnOCUpdateReady;
        event ITaldeTorEvents_OnMsiDownloadStartedEventHandler OnMsiDownloadStarted;
        event ITaldeTorEvents_OnMsiDownloadCompleteEventHandler OnMsiDownloadComplete;
        event ITaldeTorEvents_OnUpdateFailedEventHandler OnUpdateFailed;
        event ITaldeTorEvents_OnNoUpdateEventHandler OnNoUpdate;
    }

    /// <summary>
    /// Coclass interface of TaldeTorCoClassClass: the updater with its events.
    /// </summary>
    [ComImport, Guid("5A813317-E0D0-4B1C-A661-A992C9444A96"), CoClass(typeof(TaldeTorCoClassClass))]
    public interface TaldeTorCoClass : ITaldeTor, ITaldeTorEvents_Event
    {
    }

    /// <summary>
    /// The events of the source interface on the coclass, forwarded by the runtime like its
    /// methods.
    /// </summary>
    public partial class TaldeTorCoClassClass
    {
        /// <summary>
        /// Defining declarations of partial events; the implementing declarations with add and
        /// remove bodies are in TaldeTorCoClassClass.cs. Both declarations must carry the same
        /// modifiers and delegate type, so a change of signature here has to be repeated there.
        /// </summary>
        public virtual partial event ITaldeTorEvents_OnErrorEventHandler OnError;
        public virtual partial event ITaldeTorEvents_OnInfoEventHandler OnInfo;
        public virtual partial event ITaldeTorEvents_OnWarningEventHandler OnWarning;
        public virtual partial event ITaldeTorEvents_OnUpdateCompleteEventHandler OnUpdateComplete;
        public virtual partial event ITaldeTorEvents_OnConfigDownloadStartedEventHandler OnConfigDownloadStarted;
        public virtual partial event ITaldeTorEvents_OnConfigDownloadCompleteEventHandler OnConfigDownloadComplete;
        public virtual partial event ITaldeTorEvents_OnPatchDownloadStartedEventHandler OnPatchDownloadStarted;
        public virtual partial event ITaldeTorEvents_OnPatchDownloadCompleteEventHandler OnPatchDownloadComplete;
        public virtual partial event ITaldeTorEvents_OnOCUpdateReadyEventHandler OnOCUpdateReady;
        public virtual partial event ITaldeTorEvents_OnMsiDownloadStartedEventHandler OnMsiDownloadStarted;
        public virtual partial event ITaldeTorEvents_OnMsiDownloadCompleteEventHandler OnMsiDownloadComplete;
        public virtual partial event ITaldeTorEvents_OnUpdateFailedEventHandler OnUpdateFailed;
        public virtual partial event ITaldeTorEvents_OnNoUpdateEventHandler OnNoUpdate;
    }

    internal sealed partial class ITaldeTorEvents_EventProvider
    {
        /// <summary>
        /// Explicit implementation, reachable only through an ITaldeTorEvents_Event reference; the
        /// handler is passed on unchanged, and these accessors store nothing themselves.
        /// </summary>
        event ITaldeTorEvents_OnErrorEventHandler ITaldeTorEvents_Event.OnError
        {
            add { this.add_OnError(value); }
            remove { this.remove_OnError(value); }
        }

        event ITaldeTorEvents_OnInfoEventHandler ITaldeTorEvents_Event.OnInfo
        {
            add { this.add_OnInfo(value); }
            remove { this.remove_OnInfo(value); }
        }

        event ITaldeTorEvents_OnWarningEventHandler ITaldeTorEvents_Event.OnWarning
        {
            add { this.add_OnWarning(value); }
            remove { this.remove_OnWarning(value); }
        }

        event ITaldeTorEvents_OnUpdateCompleteEventHandler ITaldeTorEvents_Event.OnUpdateComplete
        {
            add { this.add_OnUpdateComplete(value); }
            remove { this.remove_OnUpdateComplete(value); }
        }

        event ITaldeTorEvents_OnConfigDownloadStartedEventHandler ITaldeTorEvents_Event.OnConfigDownloadStarted
        {
            add { this.add_OnConfigDownloadStarted(value); }
            remove { this.remove_OnConfigDownloadStarted(value); }
        }

        event ITaldeTorEvents_OnConfigDownloadCompleteEventHandler ITaldeTorEvents_Event.OnConfigDownloadComplete
        {
            add { this.add_OnConfigDownloadComplete(value); }
            remove { this.remove_OnConfigDownloadComplete(value); }
        }

        event ITaldeTorEvents_OnPatchDownloadStartedEventHandler ITaldeTorEvents_Event.OnPatchDownloadStarted
        {
            add { this.add_OnPatchDownloadStarted(value); }
            remove { this.remove_OnPatchDownloadStarted(value); }
        }

        event ITaldeTorEvents_OnPatchDownloadCompleteEventHandler ITaldeTorEvents_Event.OnPatchDownloadComplete
        {
            add { this.add_OnPatchDownloadComplete(value); }
            remove { this.remove_OnPatchDownloadComplete(value); }
        }

        event ITaldeTorEvents_OnOCUpdateReadyEventHandler ITaldeTorEvents_Event.OnOCUpdateReady
        {
            add { this.add_OnOCUpdateReady(value); }
            remove { this.remove_OnOCUpdateReady(value); }
        }

        event ITaldeTorEvents_OnMsiDownloadStartedEventHandler ITaldeTorEvents_Event.OnMsiDownloadStarted
        {
            add { this.add_OnMsiDownloadStarted(value); }
            remove { this.remove_OnMsiDownloadStarted(value); }
        }

        event ITaldeTorEvents_OnMsiDownloadCompleteEventHandler ITaldeTorEvents_Event.OnMsiDownloadComplete
        {
            add { this.add_OnMsiDownloadComplete(value); }
            remove { this.remove_OnMsiDownloadComplete(value); }
        }

        event ITaldeTorEvents_OnUpdateFailedEventHandler ITaldeTorEvents_Event.OnUpdateFailed
        {
            add { this.add_OnUpdateFailed(value); }
            remove { this.remove_OnUpdateFailed(value); }
        }

        event ITaldeTorEvents_OnNoUpdateEventHandler ITaldeTorEvents_Event.OnNoUpdate
        {
            add { this.add_OnNoUpdate(value); }
            remove { this.remove_OnNoUpdate(value); }
        }

        /// <summary>
        /// Teardown shared by Dispose: unadvises every sink still connected and releases the
        /// connection point.
        /// </summary>
        private void Finalize()
        {
            // The provider's own monitor is held for the whole teardown, so two calls cannot
            // unadvise the same sinks at once.
            lock (this)
            {
                // A null connection point means teardown already ran or nothing was ever
                // connected, so a second call returns here without touching the sinks.
                if (this.m_ConnectionPoint == null)
                {
                    return;
                }
                // Each helper's cookie from its Advise is handed back, so every sink still in the
                // list is disconnected; an exception from Unadvise leaves the method before the
                // release, with m_ConnectionPoint still set.
                foreach (ITaldeTorEvents_SinkHelper eventSinkHelper in this.m_aEventSinkHelpers)
                {
                    this.m_ConnectionPoint.Unadvise(eventSinkHelper.m_dwCookie);
                }
                // Releases the runtime's reference on the connection point's wrapper, so the COM
                // object behind it can go.
                Marshal.ReleaseComObject(this.m_ConnectionPoint);
                // Clearing both fields is what makes the early return above fire on any later
                // call.
                this.m_ConnectionPoint = null;
                this.m_aEventSinkHelpers = null;
            }
        }
    }
}
