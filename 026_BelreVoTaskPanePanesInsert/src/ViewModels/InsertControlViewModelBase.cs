/*
 * Base view model for an insert pane. It builds the options, the preview manager and the
 * identifier, formula list, arguments, information and workspace view models, and hands them to an
 * InsertController together with a shared InsertState. Subclasses construct through the protected
 * constructor and then pass the instance to Setup, which does this wiring and hooks startup
 * timing. Connection events drive a one-time asynchronous controller initialization, and every
 * outcome is reported through Status. Preview refreshes come from two sources: identifier and
 * controller output changes are coalesced through a BufferedEventFirer, while sidebar setting
 * changes refresh the preview immediately. The nested StatusHandler turns each status value into
 * the StatusMessage shown by the pane.
 */
using System;
using System.Windows.Input;
using BelreVo.TaskPane.FuelService;
using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Lib.Excel;
using BelreVo.TaskPane.Panes.Insert.Properties;
using BelreVo.Utilities.Atlas;
using System.Windows.Forms;
using System.Windows.Threading;
using System.Diagnostics.CodeAnalysis;
using Cursor = System.Windows.Forms.Cursor;
using Cursors = System.Windows.Forms.Cursors;

namespace BelreVo.TaskPane.Panes.Insert.ViewModels
{
    /// <summary>
    /// Subclasses must supply CreateOptions and CreatePreviewManager, and they perform the actual
    /// insertion by overriding InsertImplementation and, if needed, IsReadyForInsert.
    /// </summary>
    public abstract class InsertControlViewModelBase : ViewModelBase
    {
        #region Fields

        /// <summary>
        /// Created in SetupOptionsAndViewModels, so Initialize and FlushPendingEvents depend on
        /// Setup having run first.
        /// </summary>
        protected InsertController _controller;
        private OptionsViewModel _options;

        #region Initialization

        /// <summary>
        /// Becomes true only after the controller reports a successful initialization; from then
        /// on, further connection events only refresh the status.
        /// </summary>
        private bool _isInitialized;
        /// <summary>
        /// Key passed to Usage.GetStartupMessage when the formula list first finishes populating.
        /// </summary>
        private const string MessageNormalStartup = "ReadyToInsert";

        #endregion
        /// <summary>
        /// The Logged flag makes the workspace-expanded sidebar event go out at most once per
        /// instance, however often the workspace is reopened.
        /// </summary>
        private bool _loadingFormula, _isDataItemExpanded, _isInfoExpanded, _isFormulaWorkspaceExpandedLogged;
        private bool _isFormulaWorkspaceExpanded, _enableFormulas;
        private ICommand _insertCommand;
        private StatusMessageViewModel _statusMessage;
        /// <summary>
        /// Created lazily through MessageHandler, so the status starts as Uninitialized until
        /// something first sets it.
        /// </summary>
        private StatusHandler _messageHandler;

        #endregion

        #region Properties

        #region ViewModels

        /// <summary>
        /// The <see cref="IdentifierListViewModel"/> that contains this <see cref="InsertControl"/>'s
        /// selected <see cref="IdentifierViewModel"/>s.
        /// </summary>
        public IdentifierListViewModel IdentifierListViewModel { get; set; }

        /// <summary>
        /// The <see cref="FormulaListViewModel"/> that contains this <see cref="InsertControl"/>'s
        /// available <see cref="FormulaDefinitionViewModel"/>s.
        /// </summary>
        public FormulaListViewModel FormulaListViewModel { get; set; }

        /// <summary>
        /// The <see cref="FormulaArgumentsViewModel"/> that contains the insert pane's arguments.
        /// </summary>
        public FormulaArgumentsViewModel FormulaArgumentsViewModel { get; set; }

        /// <summary>
        /// The <see cref="FormulaWorkspaceViewModel"/> that contains the formula being edited.
        /// </summary>
        public FormulaWorkspaceViewModel FormulaWorkspaceViewModel { get; set; }

        /// <summary>
        /// The <see cref="FormulaInformationViewModel"/> that contains the currently selected
        /// formula's information.
        /// </summary>
        public FormulaInformationViewModel FormulaInformationViewModel { get; set; }

        /// <summary>
        /// The <see cref="OptionsViewModel"/> that contains the insert pane's options.
        /// </summary>
        public OptionsViewModel Options
        {
            get { return _options; }
            set
            {
                _options = value;
                OnPropertyChanged(nameof(Options));
            }
        }
        #endregion
        /// <summary>
        /// Set by the subclass factory during setup; UpdatePreview and ClearPreview call it
        /// directly, so it must be assigned before either of them runs.
        /// </summary>
        public PreviewManagerBase PreviewManager { get; set; }

        public virtual bool PreviewContents => true;

        /// <summary>
        /// The constructor logs every exception rather than throwing it, so a failure while
        /// subscribing to settings still produces an instance.
        /// </summary>
        [SuppressMessage("Microsoft.Design", "CA1065:DoNotRaiseExceptionsInUnexpectedLocations")]
        protected InsertControlViewModelBase()
        {
            try
            {
                // Starts with an empty status message so the pane has something to bind to before
                // any status is set.
                StatusMessage = new StatusMessageViewModel();

                // set the preview when the settings change
                SidebarSettings.DataPreview.SettingChanged += UpdatePreview;
                // These four handlers refresh the preview immediately, without buffering;
                // OnDispose removes exactly the same four.
                SidebarSettings.PowerPointDataPreview.SettingChanged += UpdatePreview;
                SidebarSettings.DateFormat.SettingChanged += UpdatePreview;
                SidebarSettings.DecimalFormat.SettingChanged += UpdatePreview;
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex); // log the message, don't throw
            }
        }

        /// <summary>
        /// The two calls must run in this order: SetUpFormulaLoadTiming subscribes to
        /// FormulaListViewModel, which only exists after SetupOptionsAndViewModels. The same
        /// instance is returned so that a subclass factory can write "return (T)Setup(new T())".
        /// </summary>
        protected static InsertControlViewModelBase Setup(
            InsertControlViewModelBase insertControlViewModel)
        {
            insertControlViewModel.SetupOptionsAndViewModels();
            insertControlViewModel.SetUpFormulaLoadTiming();
            return insertControlViewModel;
        }

        /// <summary>
        /// Builds the child view models and connects their events. The order matters: Options feeds
        /// the list and workspace view models, and the preview manager feeds InsertState.
        /// </summary>
        protected virtual void SetupOptionsAndViewModels()
        {
            Options = CreateOptions();

            // Preview manager needs to be created before InsertState
            PreviewManager = CreatePreviewManager();
            // One InsertState instance is shared between the workspace view model and the
            // controller.
            var appInsertState = new InsertState(PreviewManager);

            IdentifierListViewModel = new IdentifierListViewModel(Options);
            FormulaListViewModel = new FormulaListViewModel(Options);

            FormulaWorkspaceViewModel = new FormulaWorkspaceViewModel(Options, appInsertState);
            FormulaArgumentsViewModel = new FormulaArgumentsViewModel();
            FormulaInformationViewModel = new FormulaInformationViewModel();

            EnableFormulas = true;

            // Identifier changes go through the buffered path, so a burst of edits triggers one
            // preview refresh.
            IdentifierListViewModel.IdentifiersChanged += BufferedOnUpdatePreview;

            // Choosing an argument formula, adding an operator or selecting formula text opens the
            // data item section; text found in the FQL output opens the workspace instead.
            FormulaWorkspaceViewModel.ArgFormulaSelected += (o, e) => IsDataItemExpanded = true;
            FormulaWorkspaceViewModel.OperatorAdded += (o, e) => IsDataItemExpanded = true;

            FormulaWorkspaceViewModel.SelectFormulaTextSelected += (o, e) => IsDataItemExpanded = true;
            FormulaWorkspaceViewModel.SelectFormulaTextInFqlOutput += (o, e) => IsFormulaWorkspaceExpanded = true;

            // The controller receives every child view model, so formula selection, arguments,
            // information and workspace stay coordinated through it, not through this class.
            _controller = new InsertController(IdentifierListViewModel, FormulaListViewModel,
                FormulaArgumentsViewModel, FormulaInformationViewModel,
                FormulaWorkspaceViewModel, Options, appInsertState);

            // LoadingFormula is true between FormulaLoading and FormulaLoaded, which keeps the
            // formula info section visible while a formula is still loading.
            _controller.FormulaLoading += (o, e) =>
            {
                LoadingFormula = true;
                UpdateCurrentFormulaProperties();
            };

            _controller.FormulaLoaded += (o, e) =>
            {
                LoadingFormula = false;
                UpdateCurrentFormulaProperties();
            };

            _controller.FormulaSelectionChanged += (o, e) => UpdateCurrentFormulaProperties();
            _controller.FqlOutputChanged += (o, e) => UpdateFqlOutputProperties();

            // Output and reference value changes also use the buffered preview path.
            _controller.FullOutputChanged += BufferedOnUpdatePreview;
            _controller.ReferenceValueChanged += BufferedOnUpdatePreview;

            // A double-click insert flushes pending events first; see
            // InsertFormulaThroughDoubleClick.
            _controller.InsertRequested += (o, e) => InsertFormulaThroughDoubleClick();

            var insertPaneBufferTime = ReadOnlySettings.InsertPaneBufferTimeInMilliseconds;
            // The preview buffer is 80% of the configured insert pane buffer time, truncated to
            // whole milliseconds; for example, 500 ms gives 400 ms and 499 ms gives 399 (399.2
            // truncated).
            BufferedUpdatePreview = new BufferedEventFirer(UpdatePreview, (int)(insertPaneBufferTime * 0.8));

            // must be done last
            ConnectionMonitor.AddEventHandlerAndFire(OnConnectionStatusChanged);
        }

        /// <summary>
        /// Hook that runs when the controller is connected and initialized; the base version just
        /// shows the normal, empty status.
        /// </summary>
        protected virtual void UpdateConnectionStatus()
        {
            Status = StatusHandler.StatusValue.Normal;
        }

        /// <summary>
        /// Hook that can postpone initialization; returning false leaves the pane uninitialized
        /// until a later connection event retries.
        /// </summary>
        protected virtual bool InitializationCheck()
        {
            return true;
        }

        /// <summary>
        /// Reached on each connected event. It returns while an initialization is still running,
        /// only refreshes the status once initialized, and otherwise starts the controller. The
        /// connection listener is detached while the controller initializes, so further events
        /// cannot restart it, and the Initialized handler attaches it again whatever the result.
        /// </summary>
        private void Initialize()
        {
            try
            {
                if (IsInitializing)
                    return;

                if (IsInitialized)
                {
                    UpdateConnectionStatus();
                    return;
                }

                if (!InitializationCheck())
                    return;

                IsInitializing = true;
                RemoveConnectionStatusEventListener();
                Status = StatusHandler.StatusValue.Loading;

                _controller.InitializeAsync(false);
                // On success the status is refreshed before IsInitialized is set, so
                // InitializationComplete handlers see the updated status; on failure the pane
                // shows NotConnected and a later connection event can try again.
                _controller.Initialized += (o, e) =>
                {
                    IsInitializing = false;
                    if (e.Initialized)
                    {
                        UpdateConnectionStatus();
                        IsInitialized = true;
                    }
                    else
                    {
                        Status = StatusHandler.StatusValue.NotConnected;
                        TPLogger.Error("Error initializing Insert Tab");
                    }

                    AddConnectionStatusEventListener();
                };
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        /// <summary>
        /// Detaching first means the handler is never attached twice. With fire set to true, the
        /// handler is also run immediately for the current connection state.
        /// </summary>
        public void AddConnectionStatusEventListener(bool fire = false)
        {
            try
            {
                ConnectionMonitor.ConnectionStatusChanged -= OnConnectionStatusChanged;

                if (fire)
                    ConnectionMonitor.AddEventHandlerAndFire(OnConnectionStatusChanged);
                else
                    ConnectionMonitor.ConnectionStatusChanged += OnConnectionStatusChanged;
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        public void RemoveConnectionStatusEventListener()
        {
            try
            {
                ConnectionMonitor.ConnectionStatusChanged -= OnConnectionStatusChanged;
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        /// <summary>
        /// Guards Initialize against starting a second controller initialization while the first is
        /// still pending.
        /// </summary>
        private bool IsInitializing { get; set; }

        /// <summary>
        /// The setter raises InitializationComplete on every assignment of true, and never on an
        /// assignment of false.
        /// </summary>
        protected bool IsInitialized
        {
            get { return _isInitialized; }
            set
            {
                _isInitialized = value;
                if (_isInitialized && InitializationComplete != null)
                    InitializationComplete.Invoke(this, EventArgs.Empty);
            }
        }

        protected event EventHandler InitializationComplete;

        /// <summary>
        /// A connected event leads to initialization. A lost connection, even a brief one, shows
        /// NotConnected and closes the startup timing with the not-connected message.
        /// </summary>
        protected void OnConnectionStatusChanged(object sender, ConnectionStatusChangedEventArgs e)
        {
            try
            {
                if (e.IsConnected)
                {
                    Initialize();
                }
                else
                {
                    Status = StatusHandler.StatusValue.NotConnected;
                    // changed message once connection (even intermittent) gets lost
                    TimedEvents.ChangeMessage(StartupActionId, Usage.GetNotConnectedMessage(StartupActionId));
                    TimedFormulaLoadCompleted();
                }
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }
        #region Timing
        /// <summary>
        /// Identifies this pane's startup action in TimedEvents; subclasses can override it to time
        /// their own startup.
        /// </summary>
        protected virtual string StartupActionId => "ShowInsertTab";

        /// <summary>
        /// Subclasses can override this to change how the end of startup is detected.
        /// </summary>
        protected virtual void SetUpFormulaLoadTiming()
        {
            FormulaListViewModel.FormulaListPopulated += OnTimedFormulaLoadCompleted;
        }

        /// <summary>
        /// The handler removes itself from the list that raised it, so it runs at most once for
        /// each formula list. It then replaces the startup message with the normal one and ends the
        /// timing.
        /// </summary>
        private void OnTimedFormulaLoadCompleted(object sender, object e)
        {
            try
            {
                // We don't need to ever sync the timed formula load twice
                // so no need to refresh the event handler on refresh.
                if (sender is FormulaListViewModel formulaList)
                {
                    formulaList.FormulaListPopulated -= OnTimedFormulaLoadCompleted;
                }

                // if formula list finishes loading, switch to normal message
                TimedEvents.ChangeMessage(StartupActionId, Usage.GetStartupMessage(StartupActionId, MessageNormalStartup));
                TimedFormulaLoadCompleted();
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        /// <summary>
        /// Called when the list is populated, when the connection is lost, and by StatusHandler on
        /// its first EditingNotAvailable. The end is scheduled at ApplicationIdle priority, so it
        /// is recorded only after pending UI work on the dispatcher has finished.
        /// </summary>
        protected virtual void TimedFormulaLoadCompleted()
        {
            try
            {
                // final action must be done from the main thread of the app, hooking up to the FormulaFinished event
                SidebarUtilities.InvokeOnDispatcher(() => TimedEvents.End(StartupActionId), DispatcherPriority.ApplicationIdle);
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }
        #endregion

        #endregion

        #region Disposal

        /// <summary>
        /// Disposes the child view models, detaches the connection listener and the four setting
        /// handlers added in the constructor, then disposes the status message and the preview
        /// manager before the base disposal runs.
        /// </summary>
        protected override void OnDispose()
        {
            Options.Dispose();
            IdentifierListViewModel.Dispose();
            FormulaListViewModel.Dispose();
            FormulaArgumentsViewModel.Dispose();
            FormulaInformationViewModel.Dispose();
            FormulaWorkspaceViewModel.Dispose();

            // unhook to the event to the service layer
            RemoveConnectionStatusEventListener();

            SidebarSettings.DataPreview.SettingChanged -= UpdatePreview;
            SidebarSettings.PowerPointDataPreview.SettingChanged -= UpdatePreview;
            SidebarSettings.DateFormat.SettingChanged -= UpdatePreview;
            SidebarSettings.DecimalFormat.SettingChanged -= UpdatePreview;

            StatusMessage?.Dispose();

            if (PreviewManager != null)
            {
                PreviewManager.Dispose();
            }

            base.OnDispose();
        }

        #endregion

        #region Visibility
        /// <summary>
        /// True while a formula is loading or once the arguments view model holds a formula; the
        /// controller's loading, loaded and selection events raise the change for it.
        /// </summary>
        public bool ShouldShowFormulaInfo => LoadingFormula || FormulaArgumentsViewModel.Formula != null;

        public bool ShouldShowWorkspace => FormulaWorkspaceViewModel.ContainsOutput;

        /// <summary>
        /// An unchanged value returns early, and a change raises ShouldShowFormulaInfo rather than
        /// LoadingFormula, because the view binds to the derived property.
        /// </summary>
        public bool LoadingFormula
        {
            get { return _loadingFormula; }

            set
            {
                if (_loadingFormula == value) return;
                _loadingFormula = value;
                OnPropertyChanged(nameof(ShouldShowFormulaInfo));
            }
        }

        public bool IsDataItemExpanded
        {
            get { return _isDataItemExpanded; }
            set
            {
                _isDataItemExpanded = value;
                OnPropertyChanged(nameof(IsDataItemExpanded));
            }
        }

        public bool IsInfoExpanded
        {
            get { return _isInfoExpanded; }
            set
            {
                _isInfoExpanded = value;
                OnPropertyChanged(nameof(IsInfoExpanded));
            }
        }

        public bool IsFormulaWorkspaceExpanded
        {
            get { return _isFormulaWorkspaceExpanded; }
            set
            {
                _isFormulaWorkspaceExpanded = value;
                OnPropertyChanged(nameof(IsFormulaWorkspaceExpanded));
                if (_isFormulaWorkspaceExpanded && !_isFormulaWorkspaceExpandedLogged)
                {
                    TPLogger.LogSidebarEvent("FormulaWorkspaceExpanded");
                    _isFormulaWorkspaceExpandedLogged = true;
                }
            }
        }

        /// <summary>
        /// Set by Activate and Deactivate and read by ShouldSkipPreview, so previews are skipped
        /// while the pane is inactive.
        /// </summary>
        public bool Active { get; set; }
        #endregion

        #region Preview

        public bool SuspendHighlight { get; set; }

        /// <summary>
        /// Created near the end of SetupOptionsAndViewModels; FlushEvent forces any pending
        /// buffered refresh to run now.
        /// </summary>
        public BufferedEventFirer BufferedUpdatePreview { get; set; }
        #endregion

        #region UI Properties

        public bool EnableFormulas
        {
            get { return _enableFormulas; }
            set
            {
                _enableFormulas = value;
                OnPropertyChanged(nameof(EnableFormulas));
            }
        }
        #endregion

        #region Commands

        /// <summary>
        /// Created on first access and then reused; each click is logged before the insert is
        /// attempted.
        /// </summary>
        public ICommand InsertCommand => _insertCommand ?? (_insertCommand =
            new RelayCommand(o =>
            {
                TPLogger.LogSidebarEvent("InsertButtonClicked");
                InsertFormula();
            }));
        #endregion

        #region Status
        /// <summary>
        /// The previous message is disposed before it is replaced, so each status change frees the
        /// message it supersedes.
        /// </summary>
        public StatusMessageViewModel StatusMessage
        {
            get { return _statusMessage; }
            set
            {
                _statusMessage?.Dispose();
                _statusMessage = value;
                OnPropertyChanged(nameof(StatusMessage));
            }
        }

        private StatusHandler MessageHandler => _messageHandler ??
            (_messageHandler = new StatusHandler(this));

        /// <summary>
        /// Reading gives the handler's current value; writing calls SetStatus with no message,
        /// which most statuses accept.
        /// </summary>
        public StatusHandler.StatusValue Status
        {
            get { return MessageHandler.CurrentStatus; }
            set { MessageHandler.SetStatus(value); }
        }

        /// <summary>
        /// Passes this view model to the preview manager, which builds the preview from its current
        /// state.
        /// </summary>
        public virtual void UpdatePreview()
        {
            PreviewManager.UpdatePreview(this);
        }

        public virtual void ClearPreview()
        {
            PreviewManager.ClearPreview();
        }

        #endregion

        #region Activation
        /// <summary>
        /// Highlighting is suspended while the references are refreshed and resumes when the
        /// suspender is disposed.
        /// </summary>
        protected virtual void OnActivation()
        {
            using (new HighlightSuspender(this))
            {
                UpdateReferences();
            }
        }

        protected virtual void OnDeactivation()
        {
            StoreReferences();
        }

        /// <summary>
        /// Active is set before the Office application check, so the pane counts as active even
        /// when it returns early without refreshing.
        /// </summary>
        public virtual void Activate()
        {
            try
            {
                Active = true;
                if (!Globals.OfficeApplication.AppIsValid())
                    return;

                OnActivation();
                UpdatePreview();
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        /// <summary>
        /// References are stored before the preview is cleared, so they can be restored on the next
        /// activation.
        /// </summary>
        public virtual void Deactivate()
        {
            try
            {
                Active = false;
                OnDeactivation();
                ClearPreview();
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }
        #endregion
        /// <summary>
        /// True when Office is not connected or the pane is inactive.
        /// </summary>
        public virtual bool ShouldSkipPreview => !Globals.ConnectedToOffice || !Active;

        /// <summary>
        /// Empty by default; a subclass that does not override this does nothing on insert.
        /// </summary>
        protected virtual void InsertImplementation()
        {
        }

        protected virtual bool IsReadyForInsert()
        {
            return Globals.ConnectedToOffice;
        }

        /// <summary>
        /// The insert runs only when IsReadyForInsert returns true, which by default means Office
        /// is connected.
        /// </summary>
        protected virtual void InsertFormula()
        {
            if (!IsReadyForInsert()) return;

            InsertImplementation();
        }

        /// <summary>
        /// Flushing first makes any buffered formula selection and preview update take effect, so
        /// the insert uses the formula that was double-clicked.
        /// </summary>
        private void InsertFormulaThroughDoubleClick()
        {
            try
            {
                FlushPendingEvents();
                InsertFormula();
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        /// <summary>
        /// The controller's pending selection events are flushed before the preview, so the preview
        /// reflects the final selection.
        /// </summary>
        public void FlushPendingEvents()
        {
            _controller.FlushPendingFormulaSelectionEvents();
            BufferedUpdatePreview.FlushEvent();
        }

        /// <summary>
        /// When offline, this only shows NotConnected; otherwise it asks the formula list to
        /// refresh its recently used entries.
        /// </summary>
        public void UpdateRecentlyUsedList()
        {
            if (!FdsApi.IsOnline())
            {
                Status = StatusHandler.StatusValue.NotConnected;
            }
            else
            {
                FormulaListViewModel.CheckToRefreshRecentlyUsedList();
            }
        }

        /// <summary>
        /// A search is repeated only when the recently used list did not need refreshing, that is,
        /// when CheckToRefreshRecentlyUsedList returned false.
        /// </summary>
        public void UpdateSearchList()
        {
            if (!FdsApi.IsOnline())
            {
                Status = StatusHandler.StatusValue.NotConnected;
            }
            else if (!FormulaListViewModel.CheckToRefreshRecentlyUsedList())
            {
                FormulaListViewModel.SearchIfModeChanged();
            }
        }

        /// <summary>
        /// Setting-change handler. It shows a wait cursor for the synchronous refresh, and the
        /// finally block restores the cursor even if the refresh throws.
        /// </summary>
        private void UpdatePreview(object sender, EventArgs e)
        {
            try
            {
                Cursor.Current = Cursors.WaitCursor;

                // only want to explicitly update the preview when the settings change
                UpdatePreview();
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
            finally
            {
                ResetCursor();
            }
        }

        /// <summary>
        /// The null check covers events that arrive before BufferedUpdatePreview has been created,
        /// since IdentifiersChanged is subscribed earlier in setup.
        /// </summary>
        private void BufferedOnUpdatePreview(object sender, EventArgs e)
        {
            try
            {
                BufferedUpdatePreview?.FireEvent(sender, e);
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        /// <summary>
        /// A failure to reset the cursor is logged, so it cannot escape from the finally block that
        /// calls this method.
        /// </summary>
        private static void ResetCursor()
        {
            try
            {
                Cursor.Current = Cursors.Default;
            }
            catch (Exception ex)
            {
                TPLogger.Error("Error resetting cursor", ex);
            }
        }

        private void UpdateCurrentFormulaProperties()
        {
            OnPropertyChanged(nameof(ShouldShowFormulaInfo));
        }

        private void UpdateFqlOutputProperties()
        {
            OnPropertyChanged(nameof(ShouldShowWorkspace));
        }

        /// <summary>
        /// Only the workspace stores references; UpdateReferences restores them for both the
        /// workspace and the identifier list.
        /// </summary>
        protected virtual void StoreReferences()
        {
            try
            {
                FormulaWorkspaceViewModel.StoreReferences();
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        protected virtual void UpdateReferences()
        {
            try
            {
                FormulaWorkspaceViewModel.UpdateReferences();
                IdentifierListViewModel.UpdateReferences();
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        /// <summary>
        /// Called once from SetupOptionsAndViewModels, before CreatePreviewManager; the result is
        /// passed to the list and workspace view models.
        /// </summary>
        protected abstract OptionsViewModel CreateOptions();

        protected abstract PreviewManagerBase CreatePreviewManager();

        #region Nested Classes

        /// <summary>
        /// Holds the pane's status and turns each value into a StatusMessage on the owning view
        /// model. All accepted statuses except Normal also clear the preview.
        /// </summary>
        public class StatusHandler
        {
            private readonly InsertControlViewModelBase _insertControlViewModel;
            private StatusValue _status;
            /// <summary>
            /// Ensures the first EditingNotAvailable status ends the startup timing, while later
            /// ones leave it alone.
            /// </summary>
            private bool _isStartupTimingComplete;

            [SuppressMessage("Microsoft.Usage", "CA2213:DisposableFieldsShouldBeDisposed",
                MessageId = "_connectToBelreVo", Justification = "This is a memeber RelayCommand object instance method not a type")]
            private readonly ICommand _connectToBelreVo = new RelayCommand(o => FdsApi.LogOn());

            [SuppressMessage("Microsoft.Usage", "CA2213:DisposableFieldsShouldBeDisposed",
                MessageId = "_revertActiveField", Justification = "This is a memeber RelayCommand object instance method not a type")]
            private readonly ICommand _revertActiveField = new RelayCommand(o => ActiveField.RevertActiveField());

            [SuppressMessage("Microsoft.Usage", "CA2213:DisposableFieldsShouldBeDisposed",
                MessageId = "_reEnableXll", Justification = "This is a memeber RelayCommand object instance method not a type")]
            private readonly ICommand _reEnableXll = new RelayCommand(o => FdsXlInterface.ReEnableXll());

            private readonly string DefaultInvalidFormulaMessage = Resources.InsertControlInvalidMsg;
            private readonly string DefaultLoadingMessage = Resources.LoadingElipses;

            public StatusHandler(InsertControlViewModelBase insertControlViewModel)
            {
                if (insertControlViewModel == null) throw new ArgumentNullException(nameof(insertControlViewModel));
                _insertControlViewModel = insertControlViewModel;
                _status = StatusValue.Uninitialized;
            }

            public StatusValue CurrentStatus => _status;

            /// <summary>
            /// Passes an empty message, which Blank and NotConnected accept and which lets other
            /// statuses use their default text.
            /// </summary>
            public void SetStatus(StatusValue status)
            {
                SetStatus(status, string.Empty);
            }

            #pragma warning disable MSIntDoc // 6
            /// <summary>
            /// Records the status, then replaces the owner's StatusMessage according to it. Once
            /// AddInDisabled is set, every later call returns immediately.
            /// </summary>
            public void SetStatus(StatusValue status, string message)
            {
                // This status cannot be reverted.
                if (_status == StatusValue.AddInDisabled)
                    return;
                _status = status;

                switch (status)
                {
                    // Normal returns here, so only this status leaves the preview in place.
                    case StatusValue.Normal:
                        _insertControlViewModel.StatusMessage = new StatusMessageViewModel();
                        return;
                    // Blank accepts only a null or empty message and shows an empty one.
                    case StatusValue.Blank:
                        if (!string.IsNullOrEmpty(message))
                            throw new ArgumentOutOfRangeException(nameof(message),
                                "Cannot specify a message when setting status to Blank.");
                        _insertControlViewModel.StatusMessage = new StatusMessageViewModel(message);
                        break;
                    case StatusValue.Message:
                        _insertControlViewModel.StatusMessage = new StatusMessageViewModel(message);
                        break;
                    // Uses the caller's message when given, otherwise the default invalid-formula
                    // text; the first time, it also ends the startup timing.
                    case StatusValue.EditingNotAvailable:
                        if (!string.IsNullOrEmpty(message))
                        {
                            _insertControlViewModel.StatusMessage = new StatusMessageViewModel(message);
                        }
                        else
                        {
                            _insertControlViewModel.StatusMessage =
                            new StatusMessageViewModel(DefaultInvalidFormulaMessage);
                        }
                        FinishStartupTiming();
                        break;
                    case StatusValue.Loading:
                        if (!string.IsNullOrEmpty(message))
                        {
                            _insertControlViewModel.StatusMessage = new StatusMessageViewModel(message);
                        }
                        else
                        {
                            _insertControlViewModel.StatusMessage =
                            new StatusMessageViewModel(DefaultLoadingMessage);
                        }

                        break;
                    // The text is fixed, so any message throws; the link runs FdsApi.LogOn.
                    case StatusValue.NotConnected:
                        if (!string.IsNullOrEmpty(message))
                            throw new ArgumentOutOfRangeException(nameof(message),
                                "The 'not connected' message is standardized for now.");
                        _insertControlViewModel.StatusMessage = new ClickHereStatusMessageViewModel(
                            Resources.InsertControlNotConnected, Resources.ClickHereToConnect,
                            _connectToBelreVo, "", "");
                        break;
                    // Uninitialized is only the starting value, so setting it explicitly throws.
                    case StatusValue.Uninitialized:
                        throw new ArgumentOutOfRangeException(nameof(status), "Not a valid operation to set status to Uninitialized.");
                    case StatusValue.AddInDisabled:
                        // The registry setting defaults to true. Its false branch shows a plain
                        // message without the re-enable link.
                        if (RegistryHelper.GetRegistryBoolSetting(
                            "OfficeIntegration", "AllowXllReEnabler", true))
                        {
                            // The add-in file name named in the message depends on whether the
                            // process is 64-bit.
                            string xllName = Environment.Is64BitProcess ? "FDSXL32_64.XLL" : "FDSXL32.XLL";
                            string message1 = Resources.InsertControlReEnableXllMsg1 + " (" + xllName + ") " + Resources.InsertControlReEnableXllMsg2;
                            // Apparently the onscreen keyboard doesn't work in this window the 1st time you open it.
                            // Something else grabs the focus preventing the XLL file name from being typed.
                            // Tabbing to the menu bar appears to 'rectify' the issue.
                            _insertControlViewModel.StatusMessage = new ClickHereStatusMessageViewModel(
                                message1, Resources.InsertControlReEnableXllMsg3, _reEnableXll,
                                Resources.InsertControlReEnableXllMsg4, Resources.InsertControlReEnableXllMsg5);
                        }
                        else
                        {
                            // Less pushy option.  Let the user re-enable the xll via the Manage toolbar.
                            _insertControlViewModel.StatusMessage = new StatusMessageViewModel(
                                Resources.InsertControlAddInMsg);
                        }
                        break;
                    case StatusValue.ActiveField:
                        _insertControlViewModel.StatusMessage = new ClickHereStatusMessageViewModel(
                            "To edit an ActiveField, the code must be restored.", "Click here", _revertActiveField, "to restore the selected ActiveField.", "");
                        break;
                    // Off, and any value not handled above, throws.
                    default:
                        throw new ArgumentOutOfRangeException(nameof(status));
                }

                // Reached by every accepted status except Normal.
                _insertControlViewModel.ClearPreview();
            }
            #pragma warning restore MSIntDoc // 6

            #region Timing
            /// <summary>
            /// Once per handler instance: the first call ends the startup timing, later calls
            /// return immediately.
            /// </summary>
            private void FinishStartupTiming()
            {
                // Only want to call this for the initial setting, to synchronize the timed startup events
                // Don't want to call this if we have an error message after the initial.
                if (_isStartupTimingComplete)
                    return;

                _isStartupTimingComplete = true;
                _insertControlViewModel.TimedFormulaLoadCompleted();
            }
            #endregion

            /// <summary>
            /// Off is declared but not handled by SetStatus, where it falls into the default case
            /// and throws.
            /// </summary>
            public enum StatusValue
            {
                Uninitialized, Normal, Blank, Message, EditingNotAvailable, Loading, NotConnected, AddInDisabled, ActiveField,
                // The edit pane's name of a pane that is switched off; no status here sets it.
                Off
            }
        }
        #endregion
    }
}
