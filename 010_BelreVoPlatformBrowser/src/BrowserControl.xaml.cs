/*
 * Hosts the XAML-declared browserWindow and links it to an optional BrowserApplication host. The
 * constructor subscribes to the window's events and installs null navigation and dirty-state
 * objects. Initialize then gives the host the window's callbacks and replaces those objects with
 * wrappers around the host. Settings come from an app-state dictionary through LoadFromAppState,
 * or from prebuilt objects through LoadSettings, which popups use. SaveSettings writes them back
 * under a version marker. Closing goes through the host when there is one, otherwise straight to
 * Closed. BrowserInstancesCounter is a separate static counter.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Reflection;
using System.IO;
using BelreVo.Utilities;
using System.Collections.ObjectModel;
using BelreVo.Platform.ApplicationInterface;
using BelreVo.Utilities.Atlas;
using BelreVo.Platform.Browser.Settings;
using BelreVo.Platform.Browser.Toolbar;

namespace BelreVo.Platform.Browser
{
    /// <summary>
    /// Interaction logic for BrowserControl.xaml
    /// </summary>
    public partial class BrowserControl : UserControl, IDisposable
    {
        public delegate void LoadEndedHandler(int status);
        public event LoadEndedHandler LoadEnded = (status) => { };
        /// <summary>
        /// Every console message received is kept here for the life of the control and handed to
        /// the debug console window opened by LaunchConsole.
        /// </summary>
        private readonly ObservableCollection<ErrorData> consoleMessages = new ObservableCollection<ErrorData>();
        /// <summary>
        /// Popup width and height used when the requested PopupFeatures leave them null.
        /// </summary>
        const int DEFAULT_POPUP_WIDTH = 725;
        const int DEFAULT_POPUP_HEIGHT = 750;
        private CustomizableToolbar browserToolbar;
        private Settings.BrowserConfiguration browserConfiguration;
        private Settings.BrowserState browserState;
        private Settings.CustomConfiguration customConfiguration;
        private PopupFeatures popupFeatures;
        /// <summary>
        /// Set and read only within SaveSettings.
        /// </summary>
        private int serializationVersion;
        private const string BROWSER_SERIALIZATION_VERSION = "BROWSER_SERIALIZATION_VERSION";
        private BrowserApplicationInterface browserApp;
        private NavigationProperties navigationProperties;
        private ApplicationDirtyState dirtyState;
        private ToolbarFactory _toolbarFactory;

        public BrowserControl()
        {
            InitializeComponent();
            browserWindow.LoadEnded += new BrowserWindow.LoadEndedHandler(browserWindow_LoadEnded);
            browserWindow.TitleChanged += new BrowserWindow.TitleChangedHandler(browserWindow_TitleChanged);
            browserWindow.RequestClosing += new BrowserWindow.RequestClosingHandler(browserWindow_RequestClosing);
            browserWindow.ToggleToolbarRequested += new BrowserWindow.ToggleToolbarRequestedHandler(browserWindow_ToggleToolbarRequested);
            browserWindow.ConsoleMessageReceived += new BrowserWindow.ConsoleMessageReceivedHandler(browserWindow_ConsoleMessageReceived);
            browserWindow.ContextMenuCreated += new BrowserWindow.ContextMenuCreatedHandler(browserWindow_ContextMenuCreated);
            browserWindow.BrowserWindowSizeChanged += new BrowserWindow.BrowserWindowSizeChangedHandler(browserWindow_BrowserWindowSizeChanged);
            browserWindow.StatusChanged += new BrowserWindow.StatusChangedHandler(browserWindow_StatusChanged);
            browserWindow.PopupCreated += new BrowserWindow.PopupCreatedHandler(browserWindow_PopupCreated);
            // Placeholders so these fields are non-null before Initialize replaces them.
            navigationProperties = new NullNavigationProperties();
            dirtyState = new NullApplicationDirtyState();
        }

        /// <summary>
        /// Call before LoadFromAppState or LoadSettings, because both pass browserApp to the window
        /// and would otherwise pass null.
        /// </summary>
        public void Initialize(BrowserApplication app)
        {
            browserApp = app;

            browserApp.PrintHandler = browserWindow.Print;
            browserApp.DownloadHandler = browserWindow.Download;
            browserApp.ZoomInHandler = browserWindow.ZoomIn;
            browserApp.ZoomOutHandler = browserWindow.ZoomOut;
            browserApp.ZoomResetHandler = browserWindow.ZoomReset;
            browserApp.RefreshDataHandler = browserWindow.RefreshData;
            browserApp.ScreenPositionChangingHandler = browserWindow.OnScreenPositionChanging;
            browserApp.ToolbarVisibilityHandler = SetToolbarVisibility;

            browserApp.Closing += browserApp_Closing;
            browserApp.Closed += browserApp_Closed;

            navigationProperties = new NavigationPropertiesWrapper(browserApp);
            dirtyState = new ApplicationDirtyStateWrapper(browserApp);

            // Replaces the lazily created default factory, whose exchange is empty, so toolbars
            // built afterwards use the host's home exchange.
            ToolbarFactory = new ToolbarFactory(browserApp.HostApplicationSettings.HomeExchange);
            // Later exchange changes reach both the factory and the window; a toolbar that already
            // exists is not rebuilt here.
            browserApp.LocalExchangeChanged += exchange => ToolbarFactory.LocalExchange = exchange;
            browserApp.LocalExchangeChanged += exchange => browserWindow.LocalExchange = exchange;
        }

        public void ExecuteScriptPDFAction(ScriptBuilderInfo scriptInfo)
        {
            browserWindow.ExecuteScriptPDFAction(scriptInfo);
        }

        public void ExecuteScriptPrintAction(ScriptBuilderInfo scriptInfo)
        {
            browserWindow.ExecuteScriptPrintAction(scriptInfo);
        }

        public void ExecuteScriptSpreadSheetAction(ScriptBuilderInfo scriptInfo)
        {
            browserWindow.ExecuteScriptSpreadSheetAction(scriptInfo);
        }

        public void ExecuteScriptDocumentAction(ScriptBuilderInfo scriptInfo)
        {
            browserWindow.ExecuteScriptDocumentAction(scriptInfo);
        }

        private HostSettings CreateHostSettings()
        {
            // Without a host, null settings are passed to the factory.
            ApplicationInterface.HostApplicationSettings hostApplicationSettings = null;
            if (browserApp != null)
                hostApplicationSettings = browserApp.HostApplicationSettings;

            return new HostSettingsFactory(hostApplicationSettings).Create();
        }

        public BrowserWindow BrowserWindow
        {
            get { return browserWindow as BrowserWindow; }
        }

        /// <summary>
        /// Builds all three settings objects from the same dictionary; the timer measures only
        /// their construction. The popupFeatures value already held is passed on unchanged.
        /// </summary>
        public void LoadFromAppState(IDictionary<string, object> appState)
        {
            using (BrowserTimerFactory.Create("Browser model created, component library parsed"))
            {
                browserConfiguration = new Settings.BrowserConfiguration(appState);
                browserState = new CombinedBrowserStateDecorator(appState);
                customConfiguration = new Settings.CustomConfiguration(appState);
            }

            browserWindow.LoadSettings(browserConfiguration, browserState, customConfiguration, browserApp, popupFeatures, LoadToolbar,
                                       SetStatusBarVisibility);
            // Subscribed only after the window has loaded, so state changes raised during loading
            // do not mark the application dirty.
            browserState.StateChanged += OnStateChanged;
        }

        public void NotifyContentAboutSave()
        {
            browserWindow.ExecuteOnSaveEventCallback();
        }

        /// <summary>
        /// A null dictionary saves nothing. Otherwise the control's settings must already be
        /// loaded, since they are used unguarded.
        /// </summary>
        public void SaveSettings(IDictionary<string, object> appState)
        {
            if (appState == null)
                return;

            // A missing or non-int marker counts as version 1. Example: old state without the key
            // reads as 1, the marker becomes 2, every configuration key is set to null, and the
            // state is then serialized. The next save reads 2 and skips the clearing.
            serializationVersion = 1;
            if (appState.ContainsKey(BROWSER_SERIALIZATION_VERSION))
            {
                var versionObject = appState[BROWSER_SERIALIZATION_VERSION];
                if (versionObject is int)
                    serializationVersion = (int)versionObject;
            }

            // The new marker is written before the check, which still uses the version read above.
            appState[BROWSER_SERIALIZATION_VERSION] = 2;

            if (serializationVersion < 2)
            {
                // Concat means both configuration objects enumerate key/value pairs.
                foreach (var item in browserConfiguration.Concat(customConfiguration))
                    appState[item.Key] = null;
            }

            browserState.Serialize(appState);
        }

        public void UpdateFromAppState(IDictionary<string, object> appState)
        {
            // State and both configurations are refreshed before the window is told the arguments
            // loaded.
            browserState.UpdateState(appState);
            customConfiguration.MergeFromAppState(appState);
            browserConfiguration.Update(appState);
            browserWindow.ArgsLoaded(appState);
        }

        public void SetSymbols(IList<string> activeSymbols)
        {
            browserWindow.BroadcastSymbolsDelegate.SetSymbols(activeSymbols);
        }

        public void SetPortfolios(IEnumerable<Dictionary<string, object>> portfoliosAsMaps, PortfolioSource source)
        {
            browserWindow.CurrentPortfolioDelegate.SetPortfolios(portfoliosAsMaps, source);
        }

        public void SetAppHwnd(IntPtr hwnd)
        {
            browserWindow.AppHwnd = hwnd;
        }

        public void LoadSettings(BrowserConfiguration config, BrowserState state, CustomConfiguration args,
                                 PopupFeatures features = null)
        {
            browserConfiguration = config;
            browserState = state;
            customConfiguration = args;
            popupFeatures = features;

            browserWindow.LoadSettings(browserConfiguration, browserState, customConfiguration, browserApp, popupFeatures, LoadToolbar,
                                       SetStatusBarVisibility);
        }

        public void LoadUrl(string url, string postData = "", string headers = "")
        {
            browserWindow.LoadUrl(url, postData, headers);
        }

        public void LoadString(string html, string displayUrl)
        {
            browserWindow.LoadString(html, displayUrl, false);
        }

        public void ExecuteJavaScript(string js)
        {
            browserWindow.ExecuteJavaScript(js);
        }

        public double ZoomLevel
        {
            get
            {
                return browserWindow.ZoomLevel;
            }
            set
            {
                browserWindow.ZoomLevel = value;
            }
        }

        public object WinFormsHost
        {
            get
            {
                return browserWindow.WinFormsHost;
            }
        }

        public void DisposeBrowser()
        {
            browserWindow.DisposeBrowser();
        }

        public void SetFocusOnIdentifierWidget()
        {
            browserWindow.SetFocusOnIdentifierWidget();
            // The toolbar is optional, so it is focused only if one is loaded.
            if (browserToolbar != null)
                browserToolbar.SetFocusOnIdentifierWidget();
        }

        public void Action(string action, string payload)
        {
            browserWindow.Action(action, payload);
        }

        /// <summary>
        /// Any browser state change marks the host application dirty; with no host it is ignored.
        /// </summary>
        private void OnStateChanged()
        {
            if (browserApp != null)
                browserApp.ApplicationDirty = true;
        }

        private void LoadToolbar(string toolbarConfig)
        {
            // Any existing toolbar is removed first, so an empty config leaves none.
            RemoveToolbar();

            if (string.IsNullOrEmpty(toolbarConfig))
                return;

            try
            {
                using (BrowserTimerFactory.Create("Browser toolbar done loading"))
                {
                    browserToolbar = ToolbarFactory.Create(browserWindow, toolbarConfig);
                    var toolbar = browserToolbar;

                    // Inserted as the first child because RemoveToolbar removes index 0.
                    mainWindow.Children.Insert(0, toolbar);
                    DockPanel.SetDock(toolbar, Dock.Top);
                }
            }
            catch (Exception e)
            {
                // Load errors are logged and not rethrown.
                Log.Error("Error in loading toolbar", e);
            }
        }

        private void RemoveToolbar()
        {
            if (browserToolbar != null)
            {
                // Relies on the toolbar still being the first child of mainWindow.
                mainWindow.Children.RemoveAt(0);
                browserToolbar = null;
            }
        }

        /// <summary>
        /// Each popup gets its own Window and BrowserControl. Initialize is never called on that
        /// control, so it has no host and its close requests raise Closed directly.
        /// </summary>
        private void browserWindow_PopupCreated(BrowserConfiguration popupConfig, PopupFeatures popupFeatures)
        {
            var popup = new Window();
            var popupBrowserControl = new BrowserControl();

            popup.Content = popupBrowserControl;
            // The popup's control is disposed when its window closes.
            popup.Closed += (sender, e) => popupBrowserControl.Dispose();
            popup.LocationChanged += (sender, e) => popupBrowserControl.BrowserWindow.OnScreenPositionChanging();

            // A fresh, empty state dictionary, so the popup's state stays apart from this
            // control's.
            var popupBrowserStateMap = new Dictionary<string, object>();
            var popupBrowserState = new CombinedBrowserStateDecorator(popupBrowserStateMap);
            popupBrowserControl.LoadSettings(popupConfig, popupBrowserState, new CustomConfiguration(), popupFeatures);
            popupBrowserControl.SetToolbarVisibility(popupFeatures.ToolBarVisible);
            popupBrowserControl.SetStatusBarVisibility(popupFeatures.StatusBarVisible);

            // Both events close the hosting window, so a close request from the page ends the
            // popup.
            popupBrowserControl.Closed += (sender, e) => popup.Close();
            popupBrowserControl.Closing += (sender, e) => popup.Close();
            popupBrowserControl.TitleChanged += (title) => popup.Title = title;

            // Position is applied only when the feature gives one.
            if (popupFeatures.XPos != null)
                popup.Left = (double)popupFeatures.XPos;

            if (popupFeatures.YPos != null)
                popup.Top = (double)popupFeatures.YPos;

            // The requested width, or 725 when absent, is fixed on both the control and its inner
            // window. SizeToContent then sizes the popup around it. Height is fixed only on the
            // inner window and added with |=, giving WidthAndHeight.
            if (popupFeatures.Width != null)
            {
                popupBrowserControl.browserWindow.Width = (int)popupFeatures.Width;
                popupBrowserControl.Width = (int)popupFeatures.Width;
                popup.SizeToContent = SizeToContent.Width;
            }
            else
            {
                const int width = DEFAULT_POPUP_WIDTH;
                popupBrowserControl.browserWindow.Width = width;
                popupBrowserControl.Width = width;
                popup.SizeToContent = SizeToContent.Width;
            }

            if (popupFeatures.Height != null)
            {
                popupBrowserControl.browserWindow.Height = (int)popupFeatures.Height;
                popup.SizeToContent |= SizeToContent.Height;
            }
            else
            {
                const int height = DEFAULT_POPUP_HEIGHT;
                popupBrowserControl.browserWindow.Height = height;
                popup.SizeToContent |= SizeToContent.Height;
            }

            popup.Show();

            // After Show, the computed size is kept but SizeToContent and the fixed sizes are
            // cleared, so the content no longer has a fixed size and follows later resizing.
            popup.ClearValue(Window.SizeToContentProperty);
            popupBrowserControl.ClearValue(WidthProperty);
            popupBrowserControl.browserWindow.ClearValue(WidthProperty);
            popupBrowserControl.browserWindow.ClearValue(HeightProperty);
        }

        private void browserWindow_LoadEnded(int status)
        {
            LoadEnded(status);
        }

        private void browserWindow_ConsoleMessageReceived(int level, string message, string source, int line)
        {
            // Levels outside the enum fall back to verbose. For example, level 99 is not defined,
            // so it is logged as LOGSEVERITY_VERBOSE.
            ErrorData.LogSeverity logLevel = ErrorData.LogSeverity.LOGSEVERITY_VERBOSE;
            if (Enum.IsDefined(typeof(ErrorData.LogSeverity), level))
                logLevel = (ErrorData.LogSeverity)level;

            Log.LogMessage(ErrorData.MapLogSeverityToAtlasLoglevel[logLevel], source, line, message);
            consoleMessages.Add(new ErrorData(logLevel, message, source, line));
        }

        public delegate void TitleChangedHandler(string title);
        public event TitleChangedHandler TitleChanged;

        /// <summary>
        /// The host's title is updated before any TitleChanged listeners are called.
        /// </summary>
        private void browserWindow_TitleChanged(string title)
        {
            if (browserApp != null)
            {
                browserApp.Title = title;
            }
            if (TitleChanged != null)
            {
                TitleChanged(title);
            }
        }

        private void browserWindow_StatusChanged(string status)
        {
            StatusBarText.Text = status;
        }

        /// <summary>
        /// With a host, closing is delegated to its Close; without one, as in popups, Closed is
        /// raised at once.
        /// </summary>
        private void browserWindow_RequestClosing()
        {
            if (browserApp != null)
                browserApp.Close();
            else
                OnClosed();
        }

        public event EventHandler Closed;
        public event EventHandler Closing;

        private void OnClosed()
        {
            if (Closed != null)
                Closed(this, EventArgs.Empty);
        }

        private void browserApp_Closing(object sender, ClosingEventArgs e)
        {
            // The || short-circuits: when AsyncCancelClose returns true, CancelClose is not
            // called. The log is written and Closing is raised only if the close goes ahead.
            e.Cancel = browserWindow.AsyncCancelClose() || browserWindow.CancelClose();

            if (!e.Cancel)
                browserWindow.WriteOutLog(browserConfiguration.DisplayName, browserConfiguration.Url);

            if (!e.Cancel && Closing != null)
                Closing(this, EventArgs.Empty);
        }

        void browserApp_Closed(object sender, EventArgs e)
        {
            OnClosed();
        }

        private void browserWindow_ContextMenuCreated(ContextMenuModel.Menu menu)
        {
            // With developer options enabled, the context menu gains an entry that opens the
            // console window.
            if (browserConfiguration.EnableDevOptions)
                menu.ManagedAddButton("Show Console [debug]").ManagedOnClick += LaunchConsole;

            if (browserApp != null)
            {
                browserApp.AugmentMenu(menu);
            }
        }

        private void browserWindow_BrowserWindowSizeChanged(double width, double height)
        {
            if (browserApp != null)
            {
                browserApp.Width = width;
                browserApp.Height = height;
            }
        }

        private void LaunchConsole()
        {
            var console = new Console(consoleMessages);
            console.Show();
        }

        private void browserWindow_ToggleToolbarRequested()
        {
            // With no toolbar, one is loaded from the configuration and first collapsed, so the
            // toggle below makes it visible. If the config is empty or loading fails, nothing
            // happens.
            var toolbar = browserToolbar;

            if (toolbar == null)
            {
                LoadToolbar(browserConfiguration.Toolbar);
                toolbar = browserToolbar;
                if (toolbar == null)
                    return;
                toolbar.Visibility = Visibility.Collapsed;
            }

            SetToolbarVisibility(toolbar.Visibility != Visibility.Visible);
        }

        /// <summary>
        /// Also handed to the host as ToolbarVisibilityHandler. Without a toolbar it does nothing;
        /// otherwise the host's ToolbarVisible is kept in step.
        /// </summary>
        private void SetToolbarVisibility(bool isVisible)
        {
            var toolbar = browserToolbar;

            if (toolbar == null)
                return;

            toolbar.Visibility = isVisible ? Visibility.Visible : Visibility.Collapsed;

            if (browserApp != null)
                browserApp.ToolbarVisible = isVisible;
        }

        private void SetStatusBarVisibility(bool isVisible)
        {
            StatusBarElement.Visibility = isVisible ? Visibility.Visible : Visibility.Collapsed;
        }

        /// <summary>
        /// Created lazily with an empty exchange when used before Initialize, as happens in popups.
        /// </summary>
        private ToolbarFactory ToolbarFactory
        {
            get
            {
                if (_toolbarFactory == null)
                    _toolbarFactory = new ToolbarFactory("");
                return _toolbarFactory;
            }
            set { _toolbarFactory = value; }
        }

        #region IDisposable Members

        public void Dispose()
        {
            Dispose(true);
        }

        /// <summary>
        /// Disposes the window and toolbar only when called through Dispose().
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (disposing)
            {
                if (browserWindow != null)
                    browserWindow.Dispose();

                if (browserToolbar != null)
                    browserToolbar.Dispose();
            }
        }

        #endregion
    }

    /// <summary>
    /// Shared across all instances; a caller must call Increment for the count to change.
    /// </summary>
    public static class BrowserInstancesCounter
    {
        private static int runCounter;

        public static void Increment()
        {
            runCounter++;
        }

        public static bool IsFirstRun()
        {
            // True only when exactly one increment has happened; 0 or 2 and more give false.
            return runCounter == 1;
        }
    }
}
