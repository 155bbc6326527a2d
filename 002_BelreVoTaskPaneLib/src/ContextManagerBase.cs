using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using BelreVo.TaskPane.FuelService;
using BelreVo.Utilities.Atlas;
using BelreVo.Utilities.Office;

namespace BelreVo.TaskPane.Lib
{
    /// <summary>
    /// Implementers of this interface (via ContextManagerBase) handle both cell
    /// selections and external events like line setting changes, connection
    /// state changes, etc.
    /// </summary>
    /// <remarks>
    /// This requirement is in the DiFMHDFACT-2154 user story. For now, it is an
    /// abstract class but this may change in the future
    /// </remarks>
    public abstract class ContextManagerBase : IDisposable
    {
        /// <summary>
        /// Counts registered handlers and changes only when a handler is actually added or removed.
        /// Host, connection and Coi event hookups exist only while this is above zero.
        /// </summary>
        protected int _externEventSubscriberCount = 0;
        protected List<IContextHandler> _contextHandlers = new List<IContextHandler>();
        private OfficeSelectionInfoBase _unfilteredCurrentSelectionInfo;

        // Timer used to refresh the context after the previous refresh failed
        // because the app was busy
        private const int RetryTimerDelay = 200;
        /// <summary>
        /// Each kind of retry has at most one pending one-shot timer. Scheduling a new retry of
        /// that kind disposes the old timer, so only the newest event args are replayed.
        /// </summary>
        protected System.Threading.Timer _selectionChangedRetryTimer;
        private System.Threading.Timer _connectionStatusChangedRetryTimer;
        private System.Threading.Timer _coiEventFiredRetryTimer;
        
        #region API
        /// <summary>
        /// Preforms the necessary operations based on the current selection /
        /// context
        /// </summary>
        /// <remarks>
        /// Must be thread-safe in that the event handler will not be called on
        /// the UI thread
        /// </remarks>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        public abstract void OnBufferSelectionChanged(object sender, SelectionChangedEventArgs e);

        /// <summary>
        /// Logic to connect to the Excel/PowerPoint application object events
        /// </summary>
        protected abstract void ConnectToApplication();

        /// <summary>
        /// Logic to disconnect from the Excel/PowerPoint application object
        /// events
        /// </summary>
        protected abstract void DisconnectFromApplication();

        /// <summary>
        /// Whether the context manager's logic should operate
        /// </summary>
        /// <remarks>
        /// This allows the subclasses to use their own implementations to
        /// determine when to suspend/resume rather than relying on the
        /// sidebar state alone
        /// </remarks>
        public abstract bool IsSuspended { get; set; }

        /// <summary>
        /// Performs a logical context refresh as if the active cell just
        /// changed, regardless of whether it changed or not
        /// </summary>
        /// <remarks>
        /// This should not not be called within the normal context lifecycle
        /// as a subclass' call to AlertContextChanged should be sufficient
        /// under those circumstances
        /// 
        /// The intent of this method is to allow the managing sidebar to
        /// etablish a logical context refresh when traditionally a pure
        /// lifecycle change would not be appropriate, such as trying to
        /// identify and handle a context for an error that occurred outside the
        /// scope of an Excel refresh (data and data item error handlers)
        ///
        /// This method is not guaranteed to block until after all handlers are
        /// alerted of a context change.  If this method is called, and then
        /// AlertContextChanged(contextChangedHandlers) is called immediately
        /// after this method is invoked, the caller should still expect to see
        /// all the handlers in the contextChangedHandlers to be alerted of a
        /// context change.
        /// </remarks>
        public abstract void ForceContextRefresh();

        /// <summary>
        /// Registers the provided appropriate context handler to begin
        /// receiving context changed and other external events
        /// </summary>
        /// <param name="contextHandler">the new context handler</param>
        public void RegisterContextHandler(IContextHandler contextHandler)
        {
            // A handler that is already registered is ignored, so it never receives an event twice
            // and the count is not inflated.
            if (!_contextHandlers.Contains(contextHandler))
            {
                _contextHandlers.Add(contextHandler);

                // Start the external event handlers if this is the first handler
                // being registered
                if (_externEventSubscriberCount == 0)
                {
                    // The handler is already in the list when hookups start, so the initial
                    // connection status alert sent from StartExternalEventHandlers reaches this
                    // first handler too.
                    StartExternalEventHandlers();
                }
                _externEventSubscriberCount++;
            }
        }

        /// <summary>
        /// Unregisters the given context handler so that it is no longer alerted for
        /// context / currency change and other external events. This will do
        /// nothing if the context handler was not previously registered.
        /// </summary>
        /// <param name="contextHandler">the context handler to remove</param>
        public void UnregisterContextHandler(IContextHandler contextHandler)
        {
            // Unregistering a handler that was never registered does nothing.
            if (_contextHandlers.Contains(contextHandler))
            {
                _contextHandlers.Remove(contextHandler);

                // Stop the external event handlers if this is the last handler
                // being unregisterd
                if (_externEventSubscriberCount == 1)
                {
                    // The count is still 1 here, and events are unhooked before it drops to 0.
                    StopExternalEventHandlers();
                }
                _externEventSubscriberCount--;
            }
        }

        /// <summary>
        /// Starts handlers for any events that do not have to do with cell selections
        /// </summary>
        /// <remarks>
        /// Examples include a connection state change or a line setting change
        /// </remarks>
        protected void StartExternalEventHandlers()
        {
            // A failure partway through is logged, not thrown, so the caller still increments the
            // count even if some hookups did not complete.
            try
            {
                // Start Coi Event Handlers
                SubscribeCoiEvents();

                ConnectToApplication();

                // Subscribing before IsOnline is read means a status change that lands after the
                // read still arrives as an event.
                ConnectionMonitor.ConnectionStatusChanged += OnConnectionStatusChanged;
                HasOnlineConnection = FdsApi.IsOnline();
                var connectionStatusChangedEventArgs = new ConnectionStatusChangedEventArgs
                {
                    IsConnected = HasOnlineConnection,
                };
                // The current status is pushed right away, so handlers do not have to wait for the
                // first real change to learn whether the connection is online.
                AlertConnectionStatusChanged(connectionStatusChangedEventArgs);
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        protected void StopExternalEventHandlers()
        {
            try
            {
                // Pending retries are cancelled first, so no scheduled retry posts back into the
                // handlers once host events are disconnected.
                DisposeAllRetryTimers();

                DisconnectFromApplication();

                ConnectionMonitor.ConnectionStatusChanged -= OnConnectionStatusChanged;

                // Stop Coi Event Handlers
                UnSubscribeCoiEvents();
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        /// <summary>
        /// The FormulaParser for the currently selected cell
        /// </summary>
        /// <remarks>
        /// This will be one of FDS, DDIQ or Unknown depending on the current
        /// selection
        /// </remarks>
        public virtual BaseFormulaParser CurrentQuery { get; protected set; }

        /// <summary>
        /// A member of the ContextSelectionType enumeration depending on the
        /// current selection
        /// </summary>
        public virtual ContextSelectionType CurrentSelectionContext { get; set; }

        /// <summary>
        /// Provides information about the current cell selection
        /// </summary>
        /// <returns>The currently selected cell information</returns>
        public virtual OfficeSelectionInfoBase CurrentSelectionInfo { get; set; }

        /// <summary>
        /// Whether or not the current connection to BelreVo is online / offline
        /// </summary>
        public virtual bool HasOnlineConnection { get; set; }

        /// <summary>
        /// Provides information about the current unfiltered cell selection in Excel app.
        /// For power point it just returns current selection info.
        /// </summary>
        /// <returns>The currently selected cell information</returns>
        public virtual OfficeSelectionInfoBase UnfilteredCurrentSelectionInfo
        {
            // Returns CurrentSelectionInfo until a subclass sets an unfiltered selection.
            get { return _unfilteredCurrentSelectionInfo ?? CurrentSelectionInfo; }
            protected set { _unfilteredCurrentSelectionInfo = value; }
        }

        #endregion

        #region Event Handlers

        protected void SubscribeCoiEvents()
        {
            if (Globals.PaneManager != null)
            {
                Globals.PaneManager.ReceivedUnhandledActionID += OnCoiEvent;
            }
            else
            {
                TPLogger.Error("Coi Events Setup failed");
            }
        }

        protected void UnSubscribeCoiEvents()
        {
            if (Globals.PaneManager != null)
            {
                Globals.PaneManager.ReceivedUnhandledActionID -= OnCoiEvent;
            }
        }

        /// <summary>
        /// Called from the monitor's event. A retry calls it again on the main thread through
        /// MainThread.Post.
        /// </summary>
        public void OnConnectionStatusChanged(object sender, ConnectionStatusChangedEventArgs e)
        {
            HasOnlineConnection = e.IsConnected;
            var app = GetCurrentApplication();

            // Conn status change occurs while Excel is in presentation mode, which means
            // data cells are being exited and then redisplayed, which causes repeated 
            // values requests to FDS until Excel has finished processing the exit, which
            // is normal, but every time one of these FDS values requests responds too
            // quickly, it will generate a CONN_STATUS_CHANGE request which must be processed
            // here, so the request turns into a virtuous little loop which causes the most
            // severe instances of MHDFACT-3995 (recurring CPU spikes). Will let that loop
            // continue to run until Excel's data cell refresh process has finished looping.
            if (e.IsConnected && app != null && app.AppIsBusy)
            {
                // Retry after a delay if this conn change attempt had to wait because the
                // app was busy processing data cell exits from presentation mode
                DoConnectionStatusChangedRetry(sender, e);
                // Only a change to online is deferred while the host is busy; going offline is
                // always forwarded at once. The retry re-enters this method, so the busy check
                // repeats every 200 ms until the app is free.
                return;
            }

            // A status that is forwarded now supersedes any pending connection retry.
            DisposeRefreshRetryTimer(ref _connectionStatusChangedRetryTimer);
            AlertConnectionStatusChanged(e);
        }

        protected void AlertConnectionStatusChanged(ConnectionStatusChangedEventArgs e)
        {
            // ToList takes a snapshot, so a handler that registers or unregisters inside its
            // callback does not break the enumeration.
            foreach (var handler in _contextHandlers.OfType<IContextConnectionChangedHandler>().ToList())
            {
                handler.HandleConnectionStatusChanged(this, e);
            }
        }

        protected void OnCoiEvent(object sender, UnhandledActionIDEventArgs e)
        {
            var app = GetCurrentApplication();
            // With no current application object, the busy check is skipped and handlers run at
            // once.
            if (app != null && app.AppIsBusy)
            {
                // Retry after a delay if this CoiEvent attempt had to wait because the
                // app was busy processing data cell exits from presentation mode
                DoCoiEventRetry(sender, e);
                // A second busy event within 200 ms replaces the pending one, so only the latest
                // action ID is retried.
                return;
            }

            foreach (var handler in _contextHandlers.OfType<IContextCoiEventHandler>())
            {
                handler.HandleCoiEventFired(this, e);
            }
        }
        #endregion

        #region AlertMethods
        /// <summary>
        /// Alerts every registered unfiltered handler using the args the caller supplies.
        /// </summary>
        protected void AlertUnfilteredContextChanged(SelectionChangedEventArgs e)
        {
            foreach (var handler in _contextHandlers.OfType<IUnfilteredContextChangedHandler>().ToList())
            {
                handler.HandleUnfilteredContextChanged(this, e);
            }
        }

        /// <summary>
        /// Builds args from UnfilteredCurrentSelectionInfo and alerts only the handlers passed in,
        /// not every registered one.
        /// </summary>
        public void AlertUnfilteredContextChanged(IEnumerable<IUnfilteredContextChangedHandler> handlers)
        {
            var e = new SelectionChangedEventArgs(UnfilteredCurrentSelectionInfo);
            
            // Alert the provided handlers of a context change only
            foreach (var handler in handlers)
            {
                handler.HandleUnfilteredContextChanged(this, e);
            }
        }


        protected void AlertContextChanged(SelectionChangedEventArgs selectionChangedEventArgs,
            IEnumerable<IContextChangedHandler> contextChangedHandlers)
        {
            foreach (var handler in contextChangedHandlers)
            {
                handler.HandleContextChanged(this, selectionChangedEventArgs);
            }
        }

        protected void AlertContextChanged(SelectionChangedEventArgs selectionChangedEventArgs)
        {
            // The ToList snapshot keeps a handler that changes registration during its callback
            // from breaking the loop.
            AlertContextChanged(selectionChangedEventArgs, _contextHandlers.OfType<IContextChangedHandler>().ToList());
        }

        public void AlertContextChanged(IEnumerable<IContextChangedHandler> contextChangedHandlers)
        {
            // Reuses the stored selection instead of reading the host again.
            var selectionChangedEventArgs = new SelectionChangedEventArgs(CurrentSelectionInfo);

            // Alert the provided handlers of a context change only to avoid
            // too frequent and unnecessary refreshes as the particular
            // handlers are user initiated and can handle a soft refresh
            AlertContextChanged(selectionChangedEventArgs, contextChangedHandlers.ToList());
        }
        #endregion

        #region Retry methods
        /// <summary>
        /// Retry method to retry the ConnectionStatusChanged operation. This will start
        /// a timer to call the OnConnectionStatusChanged again after a short delay.
        /// </summary>
        protected void DoConnectionStatusChangedRetry(object sender, ConnectionStatusChangedEventArgs e)
        {
            try
            {
                // Cancels any connection retry already pending, so only this event's args are
                // replayed.
                DisposeRefreshRetryTimer(ref _connectionStatusChangedRetryTimer);

                // The timer callback runs on a thread-pool thread. The retry is posted to the main
                // thread before it touches the host app.
                TimerCallback state = (o1) =>
                {
                    // Switch to the main thread before performing the retry
                    MainThread.Post((o2) => OnConnectionStatusChanged(sender, e), null);
                };

                // Due in 200 ms with period -1 (Timeout.Infinite), so it fires once. It replays
                // the captured sender and e unchanged.
                _connectionStatusChangedRetryTimer = new System.Threading.Timer(state, null, RetryTimerDelay, -1);
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        /// <summary>
        /// Retry method to retry the Context changed operation. This will start
        /// a timer to call the OnBufferSelectionChanged again after a short delay.
        /// </summary>
        protected void DoSelectionChangedRefreshRetry(object sender, SelectionChangedEventArgs e)
        {
            try
            {
                // Only the latest selection change is retried; an earlier pending one is dropped.
                DisposeRefreshRetryTimer(ref _selectionChangedRetryTimer);

                TimerCallback state = (o1) =>
                {
                    // Switch to the main thread before performing the retry
                    MainThread.Post((o2) => OnBufferSelectionChanged(sender, e), null);
                };

                _selectionChangedRetryTimer = new System.Threading.Timer(state, null, RetryTimerDelay, -1);
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        /// <summary>
        /// Retry method to retry the CoiEvent fired operation. This will start
        /// a timer to call the OnCoiEvent again after a short delay.
        /// </summary>
        protected void DoCoiEventRetry(object sender, UnhandledActionIDEventArgs e)
        {
            try
            {
                // Only the latest Coi event is retried; an earlier pending one is dropped.
                DisposeRefreshRetryTimer(ref _coiEventFiredRetryTimer);

                TimerCallback state = (o1) =>
                {
                    // Switch to the main thread before performing the retry
                    MainThread.Post((o2) => OnCoiEvent(sender, e), null);
                };

                _coiEventFiredRetryTimer = new System.Threading.Timer(state, null, RetryTimerDelay, -1);
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        /// <summary>
        /// Performs appropriate housekeeping including disposing and removing any retry
        /// refresh timers. This should be called when any of the context manager
        /// methods that might need to be retried are disposed.
        /// </summary>
        protected void DisposeAllRetryTimers()
        {
            // Each call nulls its field, so this can be called repeatedly, and the order does not
            // matter.
            DisposeRefreshRetryTimer(ref _selectionChangedRetryTimer);
            DisposeRefreshRetryTimer(ref _coiEventFiredRetryTimer);
            DisposeRefreshRetryTimer(ref _connectionStatusChangedRetryTimer);
        }

        /// <summary>
        /// Performs appropriate housekeeping including disposing and removing
        /// any retry refresh timer for the specified refresh timer
        /// </summary>
        protected static void DisposeRefreshRetryTimer(ref System.Threading.Timer timer)
        {
            try
            {
                // Null means no retry is pending, so repeated calls are no-ops.
                if (timer == null)
                {
                    return;
                }

                // Stops the timer from firing before it is disposed.
                timer.Change(-1, -1);
                timer.Dispose();
                // Clearing the caller's field through ref marks that no retry is pending.
                timer = null;
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }
        #endregion Retry methods
        #region Startup Timing methods

        /// <summary>
        /// Tracks the startup timing details so that we can monitor how quickly the
        /// initial data is shown in the sidebar DetailView.
        /// </summary>
        public static void UpdateStartUpTiming(string contextType, string paramName, string paramValue)
        {
            // With no context type, nothing is recorded and the ShowDetailTab event is not ended.
            if (string.IsNullOrEmpty(contextType))
            {
                return;
            }

            if (!string.IsNullOrEmpty(paramName))
            {
                // A parameter is added only when it has a name; the value may be null or empty.
                TimedEvents.AddParameter("ShowDetailTab", paramName, paramValue);
            }

            TimedEvents.ChangeMessage("ShowDetailTab", Usage.GetStartupMessage("ShowDetailTab", contextType));

            // Switch to the main thread before performing the operation
            MainThread.Post((o) => FinishStartupTimingOnMainThread(), null);
        }

        /// <summary>
        /// Queues the end of the timing at ApplicationIdle priority, below input and render work.
        /// The measured time therefore covers work the dispatcher already had queued, such as
        /// drawing the detail view.
        /// </summary>
        private static void FinishStartupTimingOnMainThread()
        {
            try
            {
                // Wait for the UI thread to finish processing all pending operations
                // before ending the timing event.
                SidebarUtilities.InvokeOnDispatcher(() =>
                {
                    TimedEvents.End("ShowDetailTab");
                },
                    System.Windows.Threading.DispatcherPriority.ApplicationIdle);
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        #endregion Startup Timing methods
        #region IDisposable Support

        public void Dispose()
        {
            // Unhooks events and cancels retries no matter how many handlers remain registered.
            // The handler list and the count are left as they are.
            StopExternalEventHandlers();
        }

        /// <summary>
        /// Any host whose name is not exactly "Microsoft PowerPoint" gets the Excel application
        /// object. The result may be null.
        /// </summary>
        private static OfficeApplication GetCurrentApplication()
        {
            OfficeApplication app;
            if (Globals.OfficeAppInfo.Name == "Microsoft PowerPoint")
            {
                app = Globals.PowerPointApplication;
            }
            else
            {
                app = Globals.ExcelApplication;
            }
            return app;
        }
        #endregion IDisposable Support

        #region Coi Events Generators / Hooks
        // For Unit Testing. To Simulate Coi Event
        public void FireCoiEvent(string actionId)
        {
            // Null or empty action IDs are ignored.
            if (String.IsNullOrEmpty(actionId))
            {
                return;
            }

            UnhandledActionIDEventArgs e = new UnhandledActionIDEventArgs(actionId);
            // Goes through OnCoiEvent, so a simulated event also takes the busy-retry path.
            OnCoiEvent(this, e);
        }
        #endregion
    }
}
