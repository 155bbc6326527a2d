using System;
using System.Runtime.InteropServices;
using System.Threading;
using BelreVo.Chronos.Services;
using BelreVo.Chronos.Services.Monitoring;
using BelreVo.Chronos.Services.Sync;
using BelreVo.Interop.CoiDirector;
using BelreVo.Utilities.Atlas;
using BelreVo.Utilities.Office;

// ReSharper disable RedundantThisQualifier

namespace BelreVo.Chronos.CoiHook
{
    /// <summary>
    /// Provides support for COI processing for Chronos.
    /// </summary>
    /// <remarks>
    /// We don't expect very many events on this, so we're not
    /// going to have fine-grained locking, but are instead simply
    /// locking on the whole object. If performance becomes an issue,
    /// we can refactor.
    /// </remarks>
    [ComVisible(true)]
    [ProgId("ChronosCoiHook.CoiHandler")]
    [Guid("85C9232D-48CF-43AD-BF80-BA2783842A6C")]
    public class CoiHandler : ICoiComponent
    {
        // ReSharper disable once InconsistentNaming
        private readonly object _thisLock = new object();

        private const string ChronosIdPrefix = "Chronos.";

        private const string ChronosStartBgProcessEvent = "BackgroundProcessStart";
        private const string ChronosStopBgProcessEvent = "BackgroundProcessStop";
        private const string ChronosStartSyncEvent = "StartSync";
        private const string ChronosStopSyncEvent = "StopSync";
        private const string ChronosConnectAppointmentMonitor = "ConnectAppointmentMonitor";
        private const string ChronosShowAndActionFinish = "ShowAndActionFinish";

        private AppointmentMonitorService _appointmentMonitorService;
        private SyncService _syncService;

        private bool IsOnStaThread => Thread.CurrentThread.GetApartmentState() == ApartmentState.STA;

        /// <inheritdoc cref="ICoiComponent"/>
        /// <remarks>
        /// This object needs to be created on an STA thread so that we can later do things
        /// like file drops to the clipboard (which we do in the send-to-Chronos wizard).
        ///
        /// Fortunately, because we're a COI handler, it will be created on Outlook's
        /// main UI thread, which is necessarily an STA thread. So we don't need any
        /// extra mechanism to start a new STA thread here; but we do need to make sure
        /// that the thread is actually an STA thread.
        /// </remarks>
        public ICoiDirectorInternal CoiDirectorInternal
        {
            // Each bail-out returns before anything is created, so the handler keeps working only
            // once a later assignment passes every check. After a successful assignment, any
            // further one is refused because the sync service already exists.
            set
            {
                if (!this.IsOnStaThread)
                {
                    OfficeLogger.Error("Not on an STA apartment thread. Bailing.");
                    return;
                }

                // The sync service is the guard for double setup, because both services are
                // assigned together inside the lock below.
                if (this._syncService != null)
                {
                    OfficeLogger.Error("Sync service already created.");
                    return;
                }

                // The null check that follows still runs afterward, so a missing context stops
                // setup whatever this call did.
                ThreadUtils.ValidateCurrentSynchronizationContext();

                if (SynchronizationContext.Current == null)
                {
                    OfficeLogger.Error("Need a current sync context. Bailing.");
                    return;
                }

                lock (this._thisLock)
                {
                    var context = new ChronosContext(value);

                    // Both services share one ChronosContext built from the same director, so they
                    // talk back through a single integration layer.
                    this._appointmentMonitorService = ChronosFactory.FetchAppointmentMonitorService(context);

                    // We also need to create the sync service, even if the user is just sending
                    // stuff to Chronos. Otherwise, the UI for that shows the email as local-only,
                    // which is a dangerous footgun. (The sync service does some re-arranging of
                    // emails in the CoiProcessor, after it receives a notification about it)
                    this._syncService = ChronosFactory.FetchSyncService(context);
                }
            }
        }

        /// <inheritdoc cref="ICoiComponent"/>
        public void ProcessCommand(ICoiEvent pEvt)
        {
            // the tasks fired here eventually call function from the CoiProcessor component of Chronos, which will
            // do checks to make sure that the code is running on an STA thread and throw exceptions if not.
            if (!this.IsOnStaThread)
            {
                OfficeLogger.Error("Event not received on an STA Thread. Ignoring.");
                return;
            }

            var actionId = pEvt.ActionID;
            // Action IDs without the prefix belong to other components and are dropped without
            // logging. A null ID is treated the same way instead of throwing.
            if (actionId == null || !actionId.StartsWith(ChronosIdPrefix, StringComparison.InvariantCultureIgnoreCase))
            {
                return;
            }

            // We need to log all received events, especially if there's a problem with Chronos not
            // picking up associated events for dragged items (like Safe Senders lists), so that we
            // can continue troubleshooting that issue.
            OfficeLogger.Info($"Received ActionID: {actionId}");

            // This strips the prefix by length alone. That is valid because StartsWith above
            // already matched it, ignoring case. For example, "chronos.StartSync" becomes
            // "StartSync".
            var eventAction = actionId.Substring(ChronosIdPrefix.Length);

            // Command names match without regard to case, and names that are not recognised fall
            // through without any action. If the services were never created, because setup
            // bailed, every branch here dereferences a null field.
            if (string.Compare(eventAction, ChronosStartBgProcessEvent, StringComparison.InvariantCultureIgnoreCase) == 0)
            {
                lock (this._thisLock)
                {
                    // The folder sync listener is started or stopped separately from the sync
                    // cycle that StartSync and StopSync control.
                    this._syncService.StartFolderSyncListener();
                }
            }
            else if (string.Compare(eventAction, ChronosStopBgProcessEvent, StringComparison.InvariantCultureIgnoreCase) == 0)
            {
                lock (this._thisLock)
                {
                    this._syncService.ShutdownFolderSyncListener();
                }
            }
            else if (string.Compare(eventAction, ChronosStartSyncEvent, StringComparison.InvariantCultureIgnoreCase) == 0)
            {
                lock (this._thisLock)
                {
                    // Each SyncServiceDisplayMode ends up showing the Chronos Sync Status to varying degrees.
                    // We want to show the sync status UI because we want the sync timer
                    // to be reset after the cycle is complete, including for syncs triggered from the UI.
                    this._syncService.Start(SyncServiceDisplayMode.Modeless);
                }
            }
            else if (string.Compare(eventAction, ChronosStopSyncEvent, StringComparison.InvariantCultureIgnoreCase) == 0)
            {
                lock (this._thisLock)
                {
                    this._syncService.Stop();
                }
            }
            else if (string.Compare(eventAction, ChronosConnectAppointmentMonitor, StringComparison.InvariantCultureIgnoreCase) == 0)
            {
                lock (this._thisLock)
                {
                    this._appointmentMonitorService.Start();
                }
            }
            else if (string.Compare(eventAction, ChronosShowAndActionFinish, StringComparison.InvariantCultureIgnoreCase) == 0
                     && CoreOfficeIntegration.TryGetCoiEventPropString(pEvt, "ShowAndActionParam", out var showAndActionParam))
            {
                // Every branch takes the same object-wide lock, so commands and setup never
                // overlap even if they arrive on different threads.
                lock (this._thisLock)
                {
                    this._appointmentMonitorService.OnShowAndActionFinish(showAndActionParam);
                }
            }
        }
    }
}
