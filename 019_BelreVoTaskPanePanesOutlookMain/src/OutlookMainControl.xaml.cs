/*
 * Hosts the Outlook main task pane and swaps its content between a front page, a standard panel
 * and a meeting panel as the Outlook selection, server connection and network availability change.
 * The constructor subscribes to selection, network and clock events. OnPaneFirstSelected then
 * creates the main view model and shows the front page. Once that view model reports
 * initialization, OnPaneSelectedChanged starts or stops connection and context monitoring as the
 * pane is shown or hidden. Every trigger leads to CheckForPanelChange, which picks a panel type,
 * reuses or creates the cached panel, and installs its view model as the main view model's
 * content.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Net.NetworkInformation;
using System.Web;
using System.Windows;
using System.Windows.Controls;
using Microsoft.Win32;
using BelreVo.TaskPane.FuelService;
using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Lib.Controls;
using BelreVo.TaskPane.Panes.OutlookMain.Controls;
using BelreVo.TaskPane.Panes.OutlookMain.Models;
using BelreVo.TaskPane.Panes.OutlookMain.Utilities;
using BelreVo.TaskPane.Panes.OutlookMain.ViewModels;
using BelreVo.Utilities.Atlas;
using BelreVo.Utilities.Office.Outlook;

namespace BelreVo.TaskPane.Panes.OutlookMain
{
    public partial class OutlookMainControl : HostableControl
    {
        public override string ID => Globals.Constants.TabIdOutlookMain;
        public override string DisplayName => Globals.Constants.TabDisplayNameOutlookMain;

        /// <summary>
        /// Selection context shared with the pane; its SelectionPropsChangedHandler drives panel
        /// changes, and it is disposed together with this control.
        /// </summary>
        private readonly ContextManager _contextManager;
        /// <summary>
        /// Cache of panels created on first use, one per PanelType, so switching back to a type
        /// reuses the same control and view model.
        /// </summary>
        private readonly IDictionary<PanelType, Panel> _panels;
        /// <summary>
        /// Last known server and network states; GetPanelType forces the front page while either is
        /// false, and the change handlers ignore events that repeat the stored value.
        /// </summary>
        private bool _isConnected;
        private bool _isNetworkAvailable;

        public int OAPageID => ViewModel.ContentViewModel.OAPageID;

        /// <summary>
        /// Null until OnPaneFirstSelected assigns DataContext, which is why the handlers that can
        /// run earlier check it.
        /// </summary>
        private OutlookMainViewModel ViewModel => DataContext as OutlookMainViewModel;

        public OutlookMainControl()
        {
            // Created outside the try so that the cache exists for GetPanel and Dispose even if
            // the rest of initialization throws.
            _panels = new Dictionary<PanelType, Panel>();
            try
            {
                SidebarUtilities.LoadAssemblyFromGuidOrHeader("{4d8ced51-8c07-4dff-b117-26403e31caee}");
                _contextManager = ContextManager.GetInstance();
                _contextManager.SelectionPropsChangedHandler += Context_OnSelectionPropsChanged;

                // Seeds both states with their current values so GetPanelType is correct before
                // the first change event arrives.
                _isConnected = FdsApi.IsOnline();
                _isNetworkAvailable = NetworkInterface.GetIsNetworkAvailable();
                // NetworkChange and SystemEvents are static events that keep this control
                // referenced until Dispose unsubscribes from them.
                NetworkChange.NetworkAvailabilityChanged += OnNetworkAvailabilityChanged;
                SystemEvents.TimeChanged += OnTimeZoneChanged;
            }
            catch (Exception ex)
            {
                TPLogger.Error("Error initializing OutlookMainControl", ex);
            }
        }

        public enum PanelType
        {
            FrontPagePanelType = 0,
            StandardPanelType = 1,
            MeetingPanelType = 2
        }

        /// <summary>
        /// With the server or network down, any selection yields FrontPage. When both are up, an
        /// appointment yields Meeting if WillDisplayComponents accepts its properties and Standard
        /// otherwise, and every other item type yields Standard. IsInitialized here is the
        /// control's own WPF flag, not the view model's.
        /// </summary>
        private PanelType GetPanelType()
        {
            var panelTypeToReturn = PanelType.FrontPagePanelType;

            if (!IsInitialized || !_isConnected || !_isNetworkAvailable)
            {
                return panelTypeToReturn;
            }

            var sioType = _contextManager.SioContext.CurrentSelectedItemType;
            var ctxProps = _contextManager.CurrentSelectedItemProperties;

            if (sioType == OutlookObjType.olAppointment)
            {
                panelTypeToReturn = MeetingControlViewModel.WillDisplayComponents(ctxProps) ? PanelType.MeetingPanelType : PanelType.StandardPanelType; 
            }
            else
            {
                panelTypeToReturn = PanelType.StandardPanelType;
            }

            return panelTypeToReturn;
        }

        private Panel GetPanel(PanelType panelType)
        {
            // Each new panel gets a view model wrapping the current main view model, so this
            // relies on DataContext already being set.
            if (!_panels.ContainsKey(panelType))
            {
                Panel newPanel = null;

                switch (panelType)
                {
                    case PanelType.FrontPagePanelType:
                        newPanel = new FrontPageControl(new FrontPageControlViewModel(ViewModel));
                        break;

                    case PanelType.StandardPanelType:
                        newPanel = new StandardControl(new StandardControlViewModel(ViewModel));
                        break;

                    case PanelType.MeetingPanelType:
                        newPanel = new MeetingControl(new MeetingControlViewModel(ViewModel));
                        break;
                }

                _panels[panelType] = newPanel;
            }

            return _panels[panelType];
        }

        private void SetPanelAsContent(PanelType panelType)
        {
            var control = GetPanel(panelType);
            
            // Setup the view model
            var viewModel = control.DataContext as PanelForOutlookMainViewModel;
            var mainViewModel = ViewModel;
            // The content view model is swapped only when it differs, and BeginInit is guarded by
            // InitStarted so that re-showing a cached panel does not start its initialization
            // again.
            if (mainViewModel != null && mainViewModel.ContentViewModel != viewModel)
            {
                mainViewModel.ContentViewModel = viewModel;
                if (viewModel != null && ! viewModel.InitStarted)
                    viewModel.BeginInit();
            }
            Content = control;
        }

        private void CheckForPanelChange()
        {
            // Nothing is switched while the pane is not selected or when Outlook is absent.
            if (!PaneSelected) return;

            if (Globals.OutlookApplication == null) return; // We have no outlook! we're done.

            var panelType = GetPanelType();

            // A meeting panel falls back to the front page with a status message when the Meetings
            // feature is missing or disabled, or when the selected item's properties lack the
            // ValidResearchDataTarget flag (the masked AND yields 0).
            if (panelType == PanelType.MeetingPanelType)
            {
                var feature = ViewModel.AvailableFeatures.Fetch("Meetings");

                if (feature == null || !feature.IsEnabled)
                {
                    panelType = PanelType.FrontPagePanelType;
                    ViewModel.CurrentStatusMessage = OutlookMainViewModel.StatusMessageType.MeetingsNotAccessible;
                }
                else if ((_contextManager.CurrentSelectedItemProperties & ContextItemProperties.ValidResearchDataTarget) == 0)
                {
                    panelType = PanelType.FrontPagePanelType;
                    ViewModel.CurrentStatusMessage = OutlookMainViewModel.StatusMessageType.MeetingTypeUnsupported;
                }
            }

            SetPanelAsContent(panelType);
        }

        private void Context_OnSelectionPropsChanged(object sender, EventArgs args)
        {
            CheckForPanelChange();
        }

        private void OnConnectionStatusChanged(object sender, ConnectionStatusChangedEventArgs e)
        {
            try
            {
                // Repeated notifications with an unchanged state are dropped, so the panel is
                // re-evaluated only on a real change.
                if (_isConnected == e.IsConnected) return;

                _isConnected = e.IsConnected;
                CheckForPanelChange();
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        //determines the state of network
        private void OnNetworkAvailabilityChanged(object sender, NetworkAvailabilityEventArgs e)
        {
            try
            {
                if (_isNetworkAvailable != e.IsAvailable)
                {
                    _isNetworkAvailable = e.IsAvailable;
                   // NetworkAvailabilityChanged is raised off the UI thread, so the view model
                   // update and the panel check are posted to MainThread.
                   MainThread.Post(o =>
                    {
                        if (ViewModel == null) return;
                        ViewModel.IsNetWorkAvailable = _isNetworkAvailable;
                        // When the network returns but the view model has not finished
                        // initializing, the panel check waits for the control's Initialized event
                        // instead of running now.
                        if (_isNetworkAvailable && !ViewModel.IsInitialized)
                        {                            
                            Initialized += (s, args) => { CheckForPanelChange();};
                        }
                        else
                        {
                            CheckForPanelChange();
                        }                       
                    }, null);
                }
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        private void OnTimeZoneChanged(object sender, EventArgs args)
        {
            try
            {
                // Clears the cached culture and time zone data so that later local time
                // conversions use the new system settings.
                CultureInfo.CurrentCulture.ClearCachedData();
                TimeZoneInfo.ClearCachedData();
            }
            catch (Exception ex)
            {
                TPLogger.Error("Time zone has just changed but .NET cache could not be cleared", ex);
            }
        }

        public override void OnPaneFirstSelected()
        {
            try
            {
                var viewModel = new OutlookMainViewModel();
                // When the view model's data arrives, OnPaneSelectedChanged runs again and, now
                // passing its initialization check, starts the monitors.
                viewModel.InitializationComplete += (o, e) => OnPaneSelectedChanged();
                viewModel.Setup(_isNetworkAvailable);
                // DataContext must be set before SetPanelAsContent, because GetPanel hands
                // ViewModel to the new panel's view model and SetPanelAsContent installs that view
                // model as ContentViewModel.
                DataContext = viewModel;
                SetPanelAsContent(PanelType.FrontPagePanelType);

                InitializeComponent();
            }
            catch (Exception ex)
            {
                TPLogger.Error("Error initializing OutlookMainControl", ex);
            }

            base.OnPaneFirstSelected();
        }

        public override void OnPaneSelectedChanged()
        {
            base.OnPaneSelectedChanged();
            
            var viewModel = ViewModel;
            // Monitoring starts only after the view model has loaded; until then,
            // InitializationComplete is what calls this method again.
            if (viewModel is null || !viewModel.IsInitialized)
                return;
            try
            {
                // Connection and context handlers are attached while the pane is shown and
                // enabled, and detached in reverse order otherwise, so a hidden pane does not
                // react to Outlook or server events.
                if (PaneSelected && PaneEnabled)
                {
                    ConnectionMonitor.AddEventHandlerAndFire(OnConnectionStatusChanged);
                    viewModel.AddConnectionStatusEventListener();
                    _contextManager.StartExternalEventHandlers();
                }
                else
                {
                    _contextManager.StopExternalEventHandlers();
                    viewModel.RemoveConnectionStatusEventListener();
                    ConnectionMonitor.ConnectionStatusChanged -= OnConnectionStatusChanged;
                }
            }
            catch (Exception ex)
            {
                TPLogger.Error("OnPaneSelectedChanged exception: " + ex);
            }
        }

        public override void OnPaneTopContainerMoved()
        {
            base.OnPaneTopContainerMoved();
            // The front page has no report control; other panels look up their element named
            // ReportControl and let it update its screen position after the container moves.
            if (!(Content is Panel panel)) return;
            if (panel is FrontPageControl) return;
            var activePanelReportControl = panel.FindName("ReportControl") as HtmlReportControl;
            activePanelReportControl?.UpdateScreenPosition();
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                // Disposes the main view model and the view model of each cached panel before
                // clearing the cache.
                ViewModel?.Dispose();
                foreach (var p in _panels)
                {
                    var panel = p.Value;
                    var viewModel = panel?.DataContext as ViewModelBase;
                    viewModel?.Dispose();
                }
                _panels.Clear();
                // _contextManager stays null when the constructor threw before assigning it.
                if (_contextManager != null)
                {
                    _contextManager.SelectionPropsChangedHandler -= Context_OnSelectionPropsChanged;
                    _contextManager.Dispose();
                }
                NetworkChange.NetworkAvailabilityChanged -= OnNetworkAvailabilityChanged;
                SystemEvents.TimeChanged -= OnTimeZoneChanged;
            }
            base.Dispose(disposing);
        }
    }
}
