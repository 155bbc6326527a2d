/*
 * Coordinates the sidebar's start-up and the status message it shows. Setup creates the
 * controller, subscribes to its Initialized event and to settings-dialog visibility, sets an
 * initial status and starts listening for connection changes. A connection event, a switch of
 * IsNetWorkAvailable to true or ReinitCommand then calls Initialize. Initialize stops listening,
 * shows Loading and starts asynchronous loading. On success the loaded report states, features and
 * panel info are stored, this object is registered as the context manager's host container, any
 * pending settings dialog is configured and InitializationComplete fires. On failure a retry
 * message is shown. CurrentStatusMessage picks the status view model, one of which is built and
 * cached per message type.
 */
using BelreVo.TaskPane.FuelService.Models;
using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Panes.OutlookMain.Interfaces;
using BelreVo.TaskPane.Panes.OutlookMain.Models;
using BelreVo.TaskPane.FuelService;
using System;
using System.Collections.Generic;
using System.Windows.Input;

using BelreVo.TaskPane.Panes.OutlookMain.Utilities;
using BelreVo.TaskPane.Panes.OutlookMain.Properties;
using BelreVo.Utilities.Atlas;

namespace BelreVo.TaskPane.Panes.OutlookMain.ViewModels
{
    internal class OutlookMainViewModel : ViewModelBase, ISioClientHostContainer
    {
        #region Events
        public event EventHandler InitializationComplete;
        public event EventHandler<EventArgs> ActiveSioClientHostChanged;
        #endregion Events
        
        #region Types
        public enum StatusMessageType
        {
            Empty,
            NotConnected,
            NetworkNotAvailable,
            Loading,
            FailedToInitialise,
            MeetingsNotAccessible,
            MeetingTypeUnsupported
        }
        #endregion Types

        // Controller for all logic
        OutlookMainController _controller;

        // Configuration fetched from middle tier
        Features _availableFeatures;
        /// <summary>
        /// These configuration fields stay null until the controller reports success, so code that
        /// reads AvailableFeatures, such as ConfigureSettingsDialog, must run only after
        /// IsInitialized is true.
        /// </summary>
        ReportStates _availableReportStates;
        OutlookStandardPanelInfo _standardPanelConfigInfo;

        // The current website/data source that is being displayed
        PanelForOutlookMainViewModel _activePanelViewModel;

        // State management
        bool _isInitialized;
        /// <summary>
        /// Guards AddConnectionStatusEventListener and RemoveConnectionStatusEventListener so that
        /// at most one connection handler is attached.
        /// </summary>
        bool _isListeningToConnection;
        bool _isNetworkAvailable;
        private ISettingsDialog _settingsDialog;

        // Status messages
        readonly IDictionary<StatusMessageType, StatusMessageViewModel> _statusMessages;

        /// <summary>
        /// Starts as Empty until Setup assigns Loading or NetworkNotAvailable.
        /// </summary>
        StatusMessageType _currentStatusMessage;

        // Commands
        static ICommand _connectToBelreVoCommand;
        ICommand _reinitCommand;
        ICommand _ignoreResearchDataCommand;
        ICommand _switchToCalendarModuleCommand;

        #region Bound Properties
        public PanelForOutlookMainViewModel ContentViewModel
        {
            get
            {
                return _activePanelViewModel;
            }

            set
            {
                // Assigning the same panel again raises nothing. A real change raises
                // ActiveSioClientHostChanged rather than PropertyChanged, and listeners read the
                // new panel from ActiveSioClientHost.
                if (_activePanelViewModel == value)
                {
                    return;
                }

                _activePanelViewModel = value;
                if (ActiveSioClientHostChanged != null)
                {
                    ActiveSioClientHostChanged(this, EventArgs.Empty);
                }
            }
        }

        public bool IsInitialized
        {
            get { return _isInitialized; }
            private set
            {
                _isInitialized = value;

                // InitializationComplete is raised on every assignment of true, even if the value
                // was already true. Assigning false raises nothing.
                if (_isInitialized &&  InitializationComplete != null)
                {
                    InitializationComplete(this, EventArgs.Empty);
                }
            }
        }

        /// <summary>
        /// Whether internet connection is available to the currently logged in user
        /// </summary>
        public bool IsNetWorkAvailable
        {
            get { return _isNetworkAvailable; }
            set
            {
                if (_isNetworkAvailable == value)
                {
                    return;
                }

                _isNetworkAvailable = value;

                // Losing the network only changes the message. Regaining it does not clear that
                // message unless Initialize runs and replaces it with Loading.
                if (!_isNetworkAvailable)
                {
                    CurrentStatusMessage = StatusMessageType.NetworkNotAvailable;
                }

                // If network avaialbility changed and sidebar not initialized, see if its possible to do so 
                if (_isNetworkAvailable && !IsInitialized)
                {
                    Initialize();
                }
            }
        }

        public ReportStates AvailableReportStates { get { return _availableReportStates; } }

        public Features AvailableFeatures { get { return _availableFeatures; } }

        public OutlookStandardPanelInfo StandardPanelConfigInfo { get { return _standardPanelConfigInfo; } }

        public ISioClientHost ActiveSioClientHost
        {
            get { return _activePanelViewModel; }
        }

        /// <summary>
        /// Set by Initialize and cleared by the controller's Initialized handler, so overlapping
        /// attempts return early instead of starting a second load.
        /// </summary>
        private bool IsInitializing { get; set; }

        public StatusMessageViewModel CurrentStatusMessageViewModel
        {
            get
            {
                StatusMessageViewModel msgVm = null;
                // Each message type's view model is built once and then served from the cache.
                if (!_statusMessages.TryGetValue(_currentStatusMessage, out msgVm))
                {
                    switch (_currentStatusMessage)
                    {
                        case StatusMessageType.NotConnected:
                            // For example, NotConnected yields a message with a "click here"
                            // action bound to ConnectToBelreVoCommand.
                            msgVm = new ClickHereStatusMessageViewModel(Resources.FrontPageNotConnected, Resources.ClickHereToConnect, ConnectToBelreVoCommand);
                            break;
                        case StatusMessageType.NetworkNotAvailable:
                            msgVm = new StatusMessageViewModel(Resources.NetworkNotAvailable);
                            break;
                        case StatusMessageType.FailedToInitialise:
                            msgVm = new ClickHereStatusMessageViewModel(Resources.LoginFailed, Resources.ClickHereToRetry, ReinitCommand);
                            break;
                        case StatusMessageType.Loading:
                            msgVm = new StatusMessageViewModel(Resources.SidebarLoading);
                            break;
                        case StatusMessageType.MeetingsNotAccessible:
                            msgVm = new ClickHereStatusMessageViewModel(Resources.MeetingsNotAccessible, Resources.ClickToSwitchToStandardView, IgnoreResearchDataCommand);
                            break;
                        case StatusMessageType.MeetingTypeUnsupported:
                            msgVm = new ClickHereStatusMessageViewModel(Resources.RecurringMeetingUnsupported, Resources.ClickToSwitchToStandardView, IgnoreResearchDataCommand);
                            break;
                        default:
                            break;
                    }
                    // Empty and any value not listed fall through with msgVm null, and that null
                    // is cached too, so the UI receives null for those types.
                    _statusMessages.Add(_currentStatusMessage, msgVm);
                }

                return msgVm;
            }
        }

        public StatusMessageType CurrentStatusMessage
        {
            get { return _currentStatusMessage; }
            set
            {
                // Change notification goes out for CurrentStatusMessageViewModel, the property the
                // UI binds to, and it is raised even when the value is unchanged.
                _currentStatusMessage = value;
                OnPropertyChanged("CurrentStatusMessageViewModel");
            }
        }
        #endregion Bound Properties

        #region Binding Commands
        public static ICommand ConnectToBelreVoCommand
        {
            // The command is static, so every instance shares the one log-on command.
            get { return _connectToBelreVoCommand ?? (_connectToBelreVoCommand = new RelayCommand(o => FdsApi.LogOn())); }
        }

        public ICommand ReinitCommand
        {
            get { return _reinitCommand ?? (_reinitCommand = new RelayCommand(o =>
                                                                                  {
                                                                                      Initialize();
                                                                                  })); }
        }

        public ICommand IgnoreResearchDataCommand
        {
            get
            {
                return _ignoreResearchDataCommand ?? (_ignoreResearchDataCommand = new RelayCommand(o =>
                                                                                                        {
                                                                                                            // Each run takes an instance from
                                                                                                            // ContextManager.GetInstance and disposes it once
                                                                                                            // the call returns.
                                                                                                            using (var contextManager = ContextManager.GetInstance())
                                                                                                            {
                                                                                                                contextManager.IgnoreResearchDataOnSelection();
                                                                                                            }
                                                                                                        }));
            }
        }

        public ICommand SwitchToCalendarModuleCommand
        {
            get
            {
                return _switchToCalendarModuleCommand ?? (_switchToCalendarModuleCommand = new RelayCommand(o =>
                {
                    using (var contextManager = ContextManager.GetInstance())
                    {
                        contextManager.SwitchToCalendarModule();
                    }
                }));
            }
        }
        #endregion Binding Commands
    
        public OutlookMainViewModel()
        {
            _isInitialized = false;
            _isListeningToConnection = false;
            _statusMessages = new Dictionary<StatusMessageType, StatusMessageViewModel>();
        }

        /// <summary>
        /// Initialize to a state that does not make any service calls
        /// Not to be used to initialize the sidebar but to setup prerequisites
        /// for initialization of the sidebar.
        /// </summary>
        public void Setup(bool isNetworkAvailable)
        {
            // Setup must run before Initialize, because Initialize calls into this controller.
            _controller = new OutlookMainController();
            // One handler per controller; the controller raises Initialized only after an
            // InitializeAsync started by Initialize.
            _controller.Initialized += (o, e) =>
            {
                // The flag is cleared before the result is examined, so a later Initialize is not
                // blocked whether loading succeeded or failed.
                IsInitializing = false;
                if (e.Initialized)
                {
                 _availableReportStates = _controller.AvailableReportStates;
                 _availableFeatures = _controller.AvailableFeatures;
                 _standardPanelConfigInfo = _controller.StandardPanelInfo;

                 using (var contextManager = ContextManager.GetInstance())
                 {
                    contextManager.SioClientHostContainer = this;
                 }

                 // Done initializing Outlook Main and contained meeting(s), 
                 // Configure Settings dialog if its available
                 if (null != _settingsDialog)
                 {
                     ConfigureSettingsDialog(_settingsDialog);
                 }

                 IsInitialized = true;

                }
                else
                {
                    // The connection listener was removed by Initialize, so a retry only happens
                    // through ReinitCommand or a change in network state.
                    CurrentStatusMessage = StatusMessageType.FailedToInitialise;
                }
            
            };

            // This assigns the field directly, bypassing the IsNetWorkAvailable setter, so Setup
            // itself never starts Initialize.
            _isNetworkAvailable = isNetworkAvailable;

            _settingsDialog = null;

            var paneManager = Globals.PaneManager;
            if (paneManager != null)
            {
                paneManager.SettingsDialogVisibilityEvent += PaneManager_SettingsDialogVisibilityEvent;
            }

            // The initial message depends on the network flag passed in: Loading when it is true,
            // NetworkNotAvailable otherwise.
            CurrentStatusMessage = _isNetworkAvailable ? StatusMessageType.Loading : StatusMessageType.NetworkNotAvailable;

            // From here on, connection events, IsNetWorkAvailable or ReinitCommand can start
            // Initialize.
            AddConnectionStatusEventListener();
        }

        /// <summary>
        /// This function kicks off the loading of rest of the sidebar which involves calls to
        /// model loaing functions. 
        /// </summary>
        private void Initialize()
        {
            try
            {
                // The already-running or already-done check comes before the network check, so an
                // initialized sidebar never has its message replaced here.
                if (IsInitializing || IsInitialized)
                {
                    return; //No need for re-initialization
                }
                else if (!IsNetWorkAvailable)
                {
                    CurrentStatusMessage = StatusMessageType.NetworkNotAvailable;
                    return; // Sidebar cannot be initialized in the absence of network connectivity
                }

                IsInitializing = true;

                // Remove connection monitoring prior to our attempt to initialize
                // If the initialization fails we should still be monitoring.
                if (_isListeningToConnection)
                {
                    RemoveConnectionStatusEventListener();
                }

                CurrentStatusMessage = StatusMessageType.Loading;

                // Initialize Model Data (asynchronously since this method is being invoked in the Dispatcher thread executuion)
                _controller.InitializeAsync();
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        public void AddConnectionStatusEventListener()
        {
            // Returning early keeps the handler from being attached twice.
            if (_isListeningToConnection)
            {
                return;
            }

            try
            {
                ConnectionMonitor.AddEventHandlerAndFire(OnConnectionStatusChanged);
                // The flag is set only after the subscription succeeds. If it throws, the flag
                // stays false and a later call tries again.
                _isListeningToConnection = true;
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }            
        }

        public void RemoveConnectionStatusEventListener()
        {
            if (!_isListeningToConnection)
            {
                return;
            }

            try
            {
                ConnectionMonitor.ConnectionStatusChanged -= OnConnectionStatusChanged;
                _isListeningToConnection = false;
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }       
        }

        private void OnConnectionStatusChanged(object sender, ConnectionStatusChangedEventArgs e)
        {
            try
            {
                // If we are connected now, continue initializing UI else stop
                if (e.IsConnected)
                {
                    // A connect event during or after initialization does nothing, because
                    // Initialize returns early.
                    Initialize();
                }
                else
                {
                    // Losing the connection shows NotConnected even after initialization has
                    // completed.
                    CurrentStatusMessage = StatusMessageType.NotConnected;
                }
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        private void PaneManager_SettingsDialogVisibilityEvent(object sender, SettingDialogVisibilityArgs args)
        {
            if (null == args)
            {
                return;
            }

            // Before initialization, the dialog is kept while it is visible and dropped when it is
            // hidden, so the controller's success handler can configure it later. After
            // initialization, it is configured as soon as it is shown.
            if (IsInitialized)
            {
                if (!args.Visible)
                {
                    _settingsDialog = null;
                }
                else if (null != args.SettingsDialog)
                {
                    ConfigureSettingsDialog(args.SettingsDialog);
                }
            }
            else
            {
                _settingsDialog = args.Visible ? args.SettingsDialog : null;
            }
        }

        private void ConfigureSettingsDialog(ISettingsDialog settingsDialog)
        {
            if (null == settingsDialog)
            {
                return;
            }

            // IsMeetingsUser is true only when a "Meetings" feature exists and is enabled. For
            // example, an absent feature yields false, and ConfigurationLoaded is always sent as
            // true.
            Feature meetingFeature = AvailableFeatures.Fetch("Meetings");
            IDictionary<string, object> settings = new Dictionary<string, object>();
            settings.Add("ConfigurationLoaded", true);
            settings.Add("IsMeetingsUser", meetingFeature != null && meetingFeature.IsEnabled);
            settingsDialog.Configure(settings);
        }

        protected override void OnDispose()
        {
            RemoveConnectionStatusEventListener();
            // Cached entries for Empty and unlisted types hold null, hence the check before
            // disposing.
            foreach (var msgPair in _statusMessages)
            {
                if (null != msgPair.Value)
                {
                    msgPair.Value.Dispose();
                }
            }
            _statusMessages.Clear();

            base.OnDispose();
        }
    }
}
