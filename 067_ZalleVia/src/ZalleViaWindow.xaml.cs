/*
 * Code-behind for a confirmation dialog that shows per-application add-in load settings, a logging
 * level choice, a reset of ignored add-in history and a workstation mode status tab. The window is
 * its own DataContext and forwards its bindable properties to an AddinManager created lazily on
 * first access, which shares the DialogEvents object with the window. The window raises Loaded on
 * that object at creation, Saved on OK, Cancelling on Cancel and Closed when the window closes. OK
 * raises Saved, applies the disabled-add-in check state, writes the logging level to the registry
 * only when it changed, logs usage for each changed setting, then closes. The workstation mode tab
 * is rebuilt from scratch on each selection or refresh by comparing the active mode, the latest
 * forced fetch and any override.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Interop;
using System.Windows.Media;
using System.Windows.Media.Imaging;
using System.Windows.Threading;
using BelreVo.COIWidgets.CoiHook;
using BelreVo.Interop.AtlasLogging;
using BelreVo.Interop.Environment;
using BelreVo.Platform.Presentation;
using BelreVo.Utilities.Atlas;
using ZalleVia.Properties;

namespace ZalleVia
{
    public partial class ZalleViaWindow : ConfirmationDialogWindow
    {
        /// <summary>
        /// Registry value read once in the constructor, defaulting to 1 when absent; OK compares
        /// the selection against it so an unchanged level is neither rewritten nor logged.
        /// </summary>
        private readonly int originalLogLevel;
        /// <summary>
        /// Backing field for the lazily built ViewModel property; stays null until a bound property
        /// or a click handler first reads ViewModel.
        /// </summary>
        private AddinManager _viewModel;
        /// <summary>
        /// Event hub shared with AddinManager: the window raises Loaded, Saved, Cancelling and
        /// Closed on it, so listeners inside the manager react to the dialog's lifecycle.
        /// </summary>
        private SettingEvents DialogEvents = new SettingEvents();

        public ZalleViaWindow()
        {
            InitializeComponent();
            WindowStartupLocation = WindowStartupLocation.CenterScreen;
            Icon = ConvertToImageSource(Properties.Resources.add_in_manager_icon_multiple_sizes);
            // Binding to the window itself lets the XAML reach ExcelAddin, HasIgnoredAddin and the
            // other properties declared here, each of which forwards to the view model.
            DataContext = this;
            // Activated fires on every activation, so the OK/Cancel key setup and the foreground
            // request are repeated each time; both are idempotent.
            Activated += ZalleViaWindowOnActivated;
            HasIgnoredAddin = HistoryManager.HasIgnoredAddin();
            // Subscribed here and removed in OnClosed, so the event source does not keep a closed
            // window reachable.
            DisabledAddins.NewIgnoredAddinsDetected += DisabledAddins_NewIgnoredAddinsDetected;
            originalLogLevel = RegistryHelper.GetRegistryIntSetting("FENDEMEX", "AtlasLog", 1);
            // Only a value defined in AtlasLoggingLevel preselects the level; an undefined
            // registry number leaves SelectedLoggingLevel null, and OK then skips the registry
            // write unless the user picks a level.
            if (Enum.IsDefined(typeof(AtlasLoggingLevel), originalLogLevel))
            {
                SelectedLoggingLevel = originalLogLevel;
            }
            int? officeVersion = AddinManager.FindOutlookVersion();
            // A null version (none found) counts as false, so the dependent UI stays in its
            // default state; any major version of 15 or more sets the flag.
            OutlookVersion2013OrUpper = officeVersion.HasValue ? officeVersion.Value >= 15 : false;
        }
        
        private void ZalleViaWindowOnActivated(object sender, EventArgs e)
        {
            try
            {
                SetKeysForOkAndCancel(sender, e);
                EnsureTopmost();
            }
            catch (Exception ex)
            {
                Log.Error(ex);
            }
        }
        
        private void EnsureTopmost()
        {
            // Queued at Background priority so the foreground call runs after the dispatcher has
            // finished higher-priority work such as layout and rendering triggered by the
            // activation.
            Dispatcher.BeginInvoke(new Action(BringToFront), DispatcherPriority.Background);
        }

        private void BringToFront()
        {
            try
            {
                // The handle comes from WindowInteropHelper and is only valid once the window has
                // a native handle, which activation guarantees.
                WinApi.SetForegroundWindow(new WindowInteropHelper(this).Handle);
            }
            catch (Exception ex)
            {
                Log.Error("BringToFront failed", ex);
            }
        }
        
        public ZalleViaWindow(System.Drawing.Icon icon)
            : this()
        {
            SetIcon(icon);
        }

        private void DisabledAddins_NewIgnoredAddinsDetected(AddinsEventArgs addinsArg)
        {
            // Invoke marshals the update onto the window's dispatcher thread because dependency
            // properties can only be set there; the raising thread waits until the flag is
            // recomputed.
            Dispatcher.Invoke(() => HasIgnoredAddin = HistoryManager.HasIgnoredAddin());
        }
        public static ImageSource ConvertToImageSource(System.Drawing.Icon icon)
        {
            try
            {
                // Int32Rect.Empty converts the whole icon at its own size; any failure, including
                // a null icon throwing on Handle, falls through to the catch and yields a null
                // image.
                return Imaging.CreateBitmapSourceFromHIcon(icon.Handle, Int32Rect.Empty, BitmapSizeOptions.FromEmptyOptions());
            }
            catch (Exception)
            {
                return null;
            }
        }

        public void SetIcon(System.Drawing.Icon icon)
        {
            Icon = ConvertToImageSource(icon);
        }

        /// <summary>
        /// This and the four sibling properties each read ViewModel, so the first binding
        /// evaluation is what creates AddinManager and raises Loaded.
        /// </summary>
        public SettingElementViewModel<bool> ExcelAddin
        {
            get { return ViewModel.ExcelAddin; }
        }
        
        public SettingElementViewModel<bool> WordAddin
        {
            get { return ViewModel.WordAddin; }
        }
        
        public SettingElementViewModel<bool> PowerPointAddin
        {
            get { return ViewModel.PowerPointAddin; }
        }
        
        public SettingElementViewModel<bool> OutlookAddin
        {
            get { return ViewModel.OutlookAddin; }
        }
        
        public SettingElementViewModel<bool> OneNoteAddin
        {
            get { return ViewModel.OneNoteAddin; }
        }

        /// <summary>
        /// Null means no valid level was read or chosen; bound from the XAML and compared with
        /// originalLogLevel on OK.
        /// </summary>
        public int? SelectedLoggingLevel { get; set; }

        /// <summary>
        /// Searches the whole visual tree for buttons whose content text is exactly "OK" or
        /// "Cancel" and makes them the Enter and Escape buttons; buttons with other or null content
        /// are left unchanged.
        /// </summary>
        private void SetKeysForOkAndCancel(object sender, System.EventArgs e)
        {
            try
            {
                var parent = sender as ZalleViaWindow;

                // A sender that is not this window type is reported as an exception and then only
                // logged by the catch below, so no buttons are changed in that case.
                if (!(sender is ZalleViaWindow))
                {
                    throw new Exception(String.Format("Expected ZalleViaWindow as sender; got {0}", sender.GetType()));
                }

                foreach (var button in FindVisualChildren<System.Windows.Controls.Button>(parent))
                {
                    switch (button.Content?.ToString())
                    {
                        case ("OK"):
                            button.IsDefault = true;
                            break;
                        case ("Cancel"):
                            button.IsCancel = true;
                            break;
                    }
                }
            }
            catch (Exception ex)
            {
                Log.Error(ex);
            }
        }

        /// <summary>
        /// Creates the AddinManager at most once and raises Loaded right after construction, so
        /// listeners registered by the manager on DialogEvents receive it.
        /// </summary>
        private AddinManager ViewModel
        {
            get
            {
                if (_viewModel == null)
                {
                    _viewModel = new AddinManager(DialogEvents);
                    DialogEvents.OnLoaded(new RoutedEventArgs());
                }
                return _viewModel;
            }
        }

        #region "Button Click Events"
        /// <summary>
        /// Is called when the OK button is clicked
        /// </summary>
        private void OnOkayClicked(object sender, RoutedEventArgs e)
        {
            try
            {
                // The routed event data is copied into the saving-specific argument type so
                // listeners of DialogEvents receive the same source and handled state as the
                // click.
                var args = new SavingEventArgs()
                {
                    RoutedEvent = e.RoutedEvent,
                    Source = e.Source,
                    Handled = e.Handled
                };

                // Saved is raised before the check state is applied and before logging, so
                // listeners have processed the current values by the time usage entries are
                // written.
                DialogEvents.OnSaved(args);

                DisabledAddins.SetCheckState(ViewModel.CheckForDisabledAddinsSetting.CurrentValue);

                // Example: registry held 1 and the user leaves 1 selected, so nothing is written;
                // choosing another defined level writes that number and logs the matching usage
                // action.
                if (SelectedLoggingLevel != null && originalLogLevel != SelectedLoggingLevel.GetValueOrDefault())
                {
                    RegistryHelper.SetRegistryIntSetting("FENDEMEX", "AtlasLog", SelectedLoggingLevel.Value);
                    LogLoggingLevel((AtlasLoggingLevel) SelectedLoggingLevel.Value);
                }

                LogLoadAddins();

                LogCheckForDisabledAddins();

                // Close is reached only if every step above succeeded; any exception leaves the
                // dialog open and is just logged.
                Close();
            }
            catch (Exception ex)
            {
                Log.Error(ex);
            }
        }

        private void LogLoggingLevel(AtlasLoggingLevel loggingLevel)
        {
            // Only the four listed levels produce a usage entry; any other value cast from the
            // selection logs nothing.
            switch (loggingLevel)
            {
                case AtlasLoggingLevel.atlasErrorLevel:
                    UsageLogger.Log(ActionName.LogLevelErrorsOnly, (string)null);
                    break;
                case AtlasLoggingLevel.atlasWarningLevel:
                    UsageLogger.Log(ActionName.LogLevelWarning, (string)null);
                    break;
                case AtlasLoggingLevel.atlasInfoLevel:
                    UsageLogger.Log(ActionName.LogLevelInfo, (string)null);
                    break;
                case AtlasLoggingLevel.atlasDebugLevel:
                    UsageLogger.Log(ActionName.LogLevelDebug, (string)null);
                    break;
            }
        }

        /// <summary>
        /// Logs only a transition of the setting between its original and current values; an
        /// unchanged setting produces no entry.
        /// </summary>
        private void LogCheckForDisabledAddins()
        {
            var checkForDisabledAddinsSetting = CheckForDisabledAddinsSetting;

            if (checkForDisabledAddinsSetting.OriginalValue && !checkForDisabledAddinsSetting.CurrentValue)
            {
                UsageLogger.Log(ActionName.AutomaticTroubleshootingCleared, (string)null);
            }
            else if (!checkForDisabledAddinsSetting.OriginalValue && checkForDisabledAddinsSetting.CurrentValue)
            {
                UsageLogger.Log(ActionName.AutomaticTroubleshootingSelected, (string)null);
            }
        }

        private void LogLoadAddins()
        {
            // Each application setting is checked independently, so a single OK can log up to five
            // entries.
            LogLoadAddinChange(ExcelAddin);
            LogLoadAddinChange(WordAddin);
            LogLoadAddinChange(PowerPointAddin);
            LogLoadAddinChange(OutlookAddin);
            LogLoadAddinChange(OneNoteAddin);
        }

        /// <summary>
        /// Example: OriginalValue true and CurrentValue false logs LoadAddinCleared with the
        /// setting's name; false to true logs LoadAddinSelected; equal values log nothing.
        /// </summary>
        private void LogLoadAddinChange(SettingElementViewModel<bool> setting)
        {
            if (setting.OriginalValue && !setting.CurrentValue)
            {
                UsageLogger.Log(ActionName.LoadAddinCleared, setting.SettingName);
            }
            else if (!setting.OriginalValue && setting.CurrentValue)
            {
                UsageLogger.Log(ActionName.LoadAddinSelected, setting.SettingName);
            }
        }

        /// <summary>
        /// Is called when the Cancel button is clicked
        /// </summary>
        private void OnCancelClicked(object sender, RoutedEventArgs e)
        {
            try
            {
                // Mirrors the OK path: routing fields are copied into the cancelling argument type
                // before listeners are notified, then the window closes without raising Saved.
                var args = new CancellingEventArgs()
                {
                    RoutedEvent = e.RoutedEvent,
                    Source = e.Source,
                    Handled = e.Handled
                };

                DialogEvents.OnCancelling(args);
                Close();
            }
            catch (Exception ex)
            {
                Log.Error(ex);
            }
        }

        public void ResumeReenableAllAddins(object sender, RoutedEventArgs e)
        {
            try
            {
                // Order matters: the history is cleared first so the recomputed flag, the tray
                // icon update and the cleared-items check all see the emptied history.
                HistoryManager.ClearAllHistory();
                HasIgnoredAddin = HistoryManager.HasIgnoredAddin();
                App.Current.TrayIcon.UpdateIcon();
                DisabledAddins.CheckClearedItems();
                UsageLogger.Log(ActionName.ResumeReEnablingAll, (string)null);
            }
            catch (Exception ex)
            {
                Log.Error(ex);
            }
        }

        private void HelpImageButton_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                // Any failure to launch the help page is logged and does not affect the dialog.
                OnlineAssistantHelper.LaunchOnlineAssistant(17910); //Help Link page
            }
            catch (Exception ex)
            {
                Log.Error(ex);
            }
        }
        #endregion

        protected override void OnClosed(EventArgs e)
        {
            try
            {
                // Closed is raised on DialogEvents before the base close handling; Cancel and OK
                // both reach this path through Close.
                DisabledAddins.NewIgnoredAddinsDetected -= DisabledAddins_NewIgnoredAddinsDetected;
                DialogEvents.OnClosed(e);
                base.OnClosed(e);
            }
            catch (Exception ex)
            {
                Log.Error(ex);
            }
        }

        /// <summary>
        /// Depth-first, lazy walk: each matching child is yielded before its own descendants, and a
        /// null root yields nothing.
        /// </summary>
        private static IEnumerable<T> FindVisualChildren<T>(DependencyObject depObj) where T : DependencyObject
        {
            if (depObj != null)
            {
                for (int i = 0; i < VisualTreeHelper.GetChildrenCount(depObj); i++)
                {
                    DependencyObject child = VisualTreeHelper.GetChild(depObj, i);
                    if (child != null && child is T)
                    {
                        yield return (T)child;
                    }

                    foreach (T childOfChild in FindVisualChildren<T>(child))
                    {
                        yield return childOfChild;
                    }
                }
            }
        }

        public RegistryElementViewModel<bool> CheckForDisabledAddinsSetting
        {
            get
            {
                return ViewModel.CheckForDisabledAddinsSetting;
            }
        }

        public DoNotDisableAddinListRegistryElement AlwaysLoadOutlookAddin
        {
            get
            {
                return ViewModel.AlwaysLoadOutlookAddin;
            }
        }

        /// <summary>
        /// Registered as a dependency property, default false, so bindings update when
        /// HistoryManager reports a change of ignored add-ins.
        /// </summary>
        public static readonly DependencyProperty HasIgnoredAddinProperty
            = DependencyProperty.Register("HasIgnoredAddin", typeof(bool), typeof(ZalleViaWindow), new UIPropertyMetadata(false));

        public bool HasIgnoredAddin
        {
            get
            {
                return (bool)GetValue(HasIgnoredAddinProperty);
            }
            set
            {
                SetValue(HasIgnoredAddinProperty, value);
            }
        }

        /// <summary>
        /// Default false until the constructor sets it from the detected version.
        /// </summary>
        public static readonly DependencyProperty OutlookVersion2013OrUpperProperty
            = DependencyProperty.Register("OutlookVersion2013OrUpper", typeof(bool), typeof(ZalleViaWindow), new UIPropertyMetadata(false));

        public bool OutlookVersion2013OrUpper
        {
            get
            {
                return (bool)GetValue(OutlookVersion2013OrUpperProperty);
            }
            set
            {
                SetValue(OutlookVersion2013OrUpperProperty, value);
            }
        }

        private void OnWorkstationModeTabSelected(object sender, RoutedEventArgs e)
        {
            try
            {
                // Only selections raised by a TabItem trigger a refresh.
                if (sender is System.Windows.Controls.TabItem)
                {
                    RefreshWorkstationModeTab();
                }
            }
            catch (Exception ex)
            {
                Log.Error(ex);
            }
        }

        private void OnRefreshClicked(object sender, RoutedEventArgs e)
        {
            try
            {
                RefreshWorkstationModeTab();
            }
            catch (Exception ex)
            {
                Log.Error(ex);
            }
        }

        private void RefreshWorkstationModeTab()
        {
            try
            {
                // Reset runs first so panels, colours and status text left by a previous refresh
                // do not survive into this one.
                ResetWorkstationModeControls();
                RefreshAlvatecUserAndEnvironmentInfo();
                WorkstationMode.Mode? overrideMode = RefreshOverrideInfo();
                // latestMode comes from a forced fetch, while activeMode is the mode the
                // workstation currently runs in; the branches below compare the two together with
                // the override.
                WorkstationMode.Mode latestMode = WorkstationMode.ModeFromApvForceFetch;
                WorkstationMode.Mode activeMode = WorkstationMode.ActiveMode;
                var overrideExists = overrideMode != null;
                // Example: active Web, latest Desktop and no override gives latestModeIsActive
                // false and overrideExists false, so control reaches the final else branch.
                var latestModeIsActive = latestMode == activeMode;

                // The active mode is shown first and may be replaced below when no locking
                // applications prevent a switch.
                ActiveModeTextBlock.Text = WorkstationMode.GetDisplayName(activeMode);

                // Scenario: APV matches the mode the workstation is running in and no Override is present: just show active mode 
                if (latestModeIsActive && !overrideExists)
                {
                    Log.Info("APV matches the active Workstation mode and no override is set");
                }
                // Scenario: the workstation is running in the Override mode (with no lock): active mode and override are the same value, so show active mode
                else if (overrideExists && (overrideMode == activeMode))
                {
                    Log.Info("Override is set and matches active Workstation mode");
                    if (!latestModeIsActive)
                    {
                        Log.Info("Override differs from APV");
                        SetStatusText(GetMismatchedModeStatusText("A Workstation Mode Override of <ACTIVE_MODE> is configured and will supersede the Workstation Mode of <CONFIGURED_MODE> that is configured for your Contoso Account. To use the Workstation Mode that is configured with your Contoso Account, the Workstation Mode Override will need to be removed.", activeMode));
                    }
                }
                // Scenario:  APV mode and active mode are different and/or override is present    
                else
                {
                    Log.Info("The active Workstation mode differs from the latest APV or the override registry key is present");
                    // Called for every mismatch or unmatched override, before and regardless of
                    // whether locking applications are found.
                    WorkstationMode.SetImminentMode(latestMode);
                    var workstationModeLockingApps = WorkstationMode.GetLockingAlvatecCandidates();

                    // Scenario: APV mode and active mode are different and/or override is present AND lock detected
                    if (workstationModeLockingApps.Count > 0)
                    {
                        Log.Info("Locking apps detected");

                        // The locked colour is reverted by ResetWorkstationModeControls on the
                        // next refresh.
                        ActiveModeTextBlock.Foreground = Constants.WorkstationMode.LockedModeTextColorBrush;
                        RunningAppsStackPanel.Visibility = Visibility.Visible;
                        AlvatecAppsItemsControl.ItemsSource = workstationModeLockingApps;
                        string statusText;
                        if (overrideExists)
                        {
                            statusText = "A Workstation Mode Override is configured but has not been applied. Please exit any applications shown within the \"Applications running with the active mode:\" section and then restart Contoso Workstation. To continue using the Workstation Mode that is configured with your Contoso account, the Workstation Mode Override will need to be removed.";
                        }
                        else
                        {
                            statusText = GetMismatchedModeStatusText("Contoso is configured to run in <ACTIVE_MODE> mode while your Contoso account is configured for <CONFIGURED_MODE> mode. To ensure Contoso is running in the correct mode, please exit any applications shown within the \"Applications running with the active mode:\" section and then restart Contoso Workstation.", activeMode);
                        }
                        SetStatusText(statusText);
                    }
                    // Scenario: APV mode and active mode are different and/or override is present AND no lock detected
                    else if (!overrideExists) // if override exists must mean locking apps
                    {
                        // if we don't find blocking apps in the current mode then we want to update the Active Mode display text so the user knows the workstation is ready to switch modes on restart
                        //   this will happen either web -> client or client -> web switch with no apps remaining in the (old) active mode
                        Log.Info("No locking apps detected so updating Active Mode display text to the latest APV value");
                        ActiveModeTextBlock.Text = WorkstationMode.GetDisplayName(latestMode);
                        AlvatecAppsItemsControl.ItemsSource = new List<string>();
                    }
                }
            }

            catch (Exception ex)
            {
                // Controls already updated before the exception keep their new values; only the
                // status text reports the failure.
                SetStatusText("Error refreshing Workstation mode");
                Log.Error(ex);
            }
        }

        private static string GetMismatchedModeStatusText(string statusTextTemplate, WorkstationMode.Mode runningMode)
        {
            string runningModeDisplayText = WorkstationMode.GetDisplayName(runningMode, true);
            // The configured mode is taken to be the opposite of the running one. With two modes,
            // a running Web gives Desktop and any other value gives Web.
            string configuredModeText = WorkstationMode.GetDisplayName(runningMode == WorkstationMode.Mode.Web ? WorkstationMode.Mode.Desktop : WorkstationMode.Mode.Web, true);
            // Both placeholders are replaced at every occurrence; a template without them is
            // returned unchanged.
            return statusTextTemplate.Replace("<ACTIVE_MODE>", runningModeDisplayText).Replace("<CONFIGURED_MODE>", configuredModeText);
        }

        private void RefreshAlvatecUserAndEnvironmentInfo()
        {
            // get environment info from EnvironmentManager

            IEnvironmentManager3 envMgr = new EnvironmentManagerClass();
            try
            {
                UsernameTextBlock.Text = UserInformation.UserName;
                // Appends a morphed marker to the serial when the environment manager reports it.
                SerialTextBlock.Text = UserInformation.Serial + (envMgr.isMorphed() ? " (morphed) " : "");
                if (envMgr.ServiceEnvironment == EnvironmentType_t.EnvironmentStaging)
                {
                    string activeOverride = envMgr.ActiveOverride;
                    // Example: staging with active override "X" shows "Staging /Override: X"; an
                    // empty or null override shows just "Staging".
                    EnvTextBlock.Text = "Staging" + (string.IsNullOrEmpty(activeOverride) ? "" : " /Override: " + activeOverride);
                    EnvLabelTextBlock.Visibility = Visibility.Visible;
                    EnvTextBlock.Visibility = Visibility.Visible;
                }
                else
                {
                    EnvLabelTextBlock.Visibility = Visibility.Collapsed;
                    EnvTextBlock.Visibility = Visibility.Collapsed;
                }
            }
            finally
            {
                // FinalReleaseComObject drops every runtime reference to the COM object; any error
                // during release is ignored so it cannot mask an exception from the try.
                try { System.Runtime.InteropServices.Marshal.FinalReleaseComObject(envMgr); } catch { }               
            }
        }

        private WorkstationMode.Mode? RefreshOverrideInfo()
        {
            // The returned nullable mode is the same value RefreshWorkstationModeTab uses to pick
            // its branch, so display and logic stay consistent.
            var overrideMode = WorkstationMode.GetOverrideMode();
            if (overrideMode != null)
            {
                ApvOverrideTextBlock.Text = WorkstationMode.GetDisplayName((WorkstationMode.Mode)overrideMode, true);
                ApvOverrideStackPanel.Visibility = Visibility.Visible;
            }
            else
            {
                // The placeholder text is set even though its panel is collapsed.
                ApvOverrideTextBlock.Text = "NOT FOUND";
                ApvOverrideStackPanel.Visibility = Visibility.Collapsed;
            }

            return overrideMode;
        }

        /// <summary>
        /// Brings the tab back to its default state: status hidden, environment, running-apps and
        /// override panels collapsed, active mode in the default colour.
        /// </summary>
        private void ResetWorkstationModeControls()
        {
            ClearStatusText();
            EnvLabelTextBlock.Visibility = Visibility.Collapsed;
            EnvTextBlock.Visibility = Visibility.Collapsed;
            RunningAppsStackPanel.Visibility = Visibility.Collapsed;
            ApvOverrideStackPanel.Visibility = Visibility.Collapsed;
            ActiveModeTextBlock.Foreground = Constants.WorkstationMode.DefaultModeTextColorBrush; 
        }

        private void SetStatusText(string text)
        {
            // Setting text and visibility together keeps a message from being hidden after an
            // earlier ClearStatusText.
            StatusTextBlock.Text = text;
            StatusTextBlock.Visibility = Visibility.Visible;
        }

        private void ClearStatusText()
        {
            StatusTextBlock.Text = "";
            StatusTextBlock.Visibility = Visibility.Collapsed;
        }
    }
}
