/*
 * Embeds a browser control in a WPF user control and connects it to the host application and to
 * the page's JavaScript. LoadFromAppState or the public LoadSettings leads into a private
 * LoadSettings, which creates the browser through LoadConfiguration, DoStartupFromConfiguration
 * and CreateBrowser. It then replaces the null-object menu, portfolio and symbol delegates with
 * ones built from the host application, builds and registers the JavaScript-facing objects in
 * ReadyJSSettings, and loads the first URL. After that, browser events drive the class: page
 * property and event reads and writes go to propertyManager and jsEventCallbackRegistry, and
 * promise calls go to jsPromiseRegistry. Host commands become JavaScript events through
 * eventExecutor, and a close request waits on a short timer before the browser is disposed.
 */
using BelreVo.ContextMenu;
using BelreVo.Interop.DataService;
using BelreVo.Interop.BelreVoApp;
using BelreVo.Interop.MelsaTor;
using BelreVo.Platform.Browser.JavascriptRegistration;
using BelreVo.Platform.Browser.Settings;
using BelreVo.Platform.Presentation;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using System.Security.Permissions;
using System.Text;
using System.Timers;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Threading;
using BelreVo.Interop.AtlasLogging;
using BelreVo.Interop.Browser;
using BelreVo.Interop.BrowserMp;
using BelreVo.Interop.BrowserMp.Ax;
using AuthType = BelreVo.Interop.BrowserMp.AuthType;
using BelreVo.Platform.ApplicationInterface;
using BelreVo.Utilities.Atlas;
using System.Windows.Forms.Integration;
using Log = BelreVo.Utilities.Atlas.Log;
using BelreVo.ContextMenuModel;
using Menu = BelreVo.ContextMenuModel.Menu;

namespace BelreVo.Platform.Browser
{
    /// <summary>
    /// Interaction logic for BrowserWindow.xaml
    /// </summary>
    public partial class BrowserWindow : UserControl, IDisposable
    {
        /// <summary>
        /// Starts with an empty log stamp and its own logger instance. ReadyJSSettings replaces it
        /// with one built from config.AppLogStamp and the current AtlasLogger, and the AtlasLogger
        /// setter also pushes a new logger into whichever instance is current.
        /// </summary>
        private WorkstationFunctions workstationFunctions = new WorkstationFunctions(String.Empty, new AtlasLoggerClass());
        /// <summary>
        /// This is a separate logger instance from the one given to workstationFunctions above, so
        /// the two differ until the AtlasLogger setter or ReadyJSSettings aligns them.
        /// </summary>
        private IAtlasLogger _atlasLogger = new AtlasLoggerClass();
        private static readonly string INTERNAL_DEBUGGING_SCHEME = "internal://";
        /// <summary>
        /// Interval in milliseconds for the System.Timers.Timer in TimedClose, that is, the delay
        /// between the browser asking to close and WindowClosing running on the UI thread.
        /// </summary>
        private static readonly int JS_CLOSE_TIMEOUT = 100;

        /// <summary>
        /// Backs the page's synchronous and asynchronous property reads and writes. It is cleared
        /// in DoStartupFromConfiguration and whenever the browser releases its JavaScript context.
        /// </summary>
        public readonly PropertyManager propertyManager = new PropertyManagerImpl();
        /// <summary>
        /// Holds page-registered callbacks keyed by event name and namespace. The same instance is
        /// handed to the event executor, the script builder delegate, the closing handler and the
        /// dispatchers, so clearing it silences all of them at once.
        /// </summary>
        public readonly JSEventCallbackRegistry jsEventCallbackRegistry = new JSEventCallbackRegistryImpl();

        private NavigationProperties navigationProperties;
        private ApplicationDirtyState dirtyState;
        private EventExecutor eventExecutor;
        /// <summary>
        /// False until OnIsVisibleChanged first runs. The size-restore branch only applies after
        /// that first call.
        /// </summary>
        private bool hasBeenShown;
        /// <summary>
        /// The last known browser size, captured when the control is hidden and after every load
        /// ends. OnIsVisibleChanged restores it when the control reappears with a zero size.
        /// </summary>
        private int windowWidth;
        private int windowHeight;
        private NotificationTrigger notificationTriggerFunctions;
        private BelreVo.Platform.Browser.Settings.BrowserConfiguration config;
        /// <summary>
        /// Optional toolbar loader passed into LoadSettings. It is called once during settings load
        /// with the configured toolbar title.
        /// </summary>
        private LoadToolbarHandler loadToolbar;
        private ZoomState zoomState;
        private JSCustomArguments jsCustomArguments;
        private BrowserUtilityFunctions browserUtilityFunctions;
        private BrowserActions browserActions;
        private BrowserActionsNotary browserActionsNotary;
        private NavigationPropertiesDispatcher navigationPropertiesDispatcher;
        private ApplicationDirtyStateDispatcher applicationStatesDispatcher;
        private DeprecatedFunctions deprecatedFunctions;
        private DebugFunctions debugFunctions;
        private SymbolFunctions symbolFunctions;
        private VisibilityFunctions visibilityFunctions;
        private AxBrowserMpFunctions axBrowserFunctions;
        private ClipboardFunctions clipboardFunctions;
        private RunAppFunctions runAppFunctions;
        private ReportRefresher reportRefresher;
        /// <summary>
        /// Stays null until CreateBrowser runs, so every member that touches it needs
        /// LoadConfiguration to have been called with a non-null configuration first.
        /// </summary>
        public BrowserAxHost browser;
        private OnSaveEventExecutor onSaveExecutor;
        private BrowserApplicationInterface browserApp;
        /// <summary>
        /// This configuration supplies Toolbar, HideStatusBar and SyvaRelLinkName. It can differ
        /// from config: LoadFromAppState builds config from the app state but stores the caller's
        /// configuration here, and UpdateFromAppState updates both.
        /// </summary>
        private BelreVo.Platform.Browser.Settings.BrowserConfiguration browserConfiguration;
        private BrowserState browserState;
        private CustomConfiguration customConfiguration;

        /// <summary>
        /// Updated on every AddressChanged event. It is used for the connection-error usage log and
        /// as the input to GetSYVARELLink.
        /// </summary>
        private string currentURL = "";
        public JSState jsState { get; private set; }

        /// <summary>
        /// Last computed deep link. It is overwritten on every read of SyvarelLink, so it is never
        /// served stale.
        /// </summary>
        private string _syvarelLink = "";
        public JSPromiseRegistry jsPromiseRegistry { get; private set; }

        public FunctionNotary ShortcutMenuFunctions { get; set; }
        public FunctionNotary BroadcastMenuFunctions { get; set; }
        public FunctionNotary BroadcastChannelsFunctions { get; set; }
        public FunctionNotary ShareMenuFunctions { get; set; }
        public FunctionNotary PostMessageFunctions { get; set; }

        public ActiveSymbolsObservable ActiveSymbolsObservable { get; private set; }
        public BroadcastSymbolsDelegate BroadcastSymbolsDelegate { get; private set; }
        public CurrentPortfolioDelegate CurrentPortfolioDelegate { get; private set; }

        public BasePrintSettings PrintSettings { get;  set; }
        private HostSettingsDispatcher HostSettingsDispatcher { get; set; }
        public BaseContextMenuHandler ContextMenuHandler { get; set; }

        /// <summary>
        /// Replaced in the private LoadSettings with settings built from the host application.
        /// RegisterApi wraps it in HostSettingsDispatcher, so it must be set before ReadyJSSettings
        /// runs.
        /// </summary>
        public HostSettings HostApplicationSettings { get; set; } 
#pragma warning disable
        /// <summary>
        /// Raised by browseWindow_Closing and browserWindow_Closed with this control as sender. The
        /// fallback popup in OnPopupCreated closes its window on either event.
        /// </summary>
        public event EventHandler Closed;
        public event EventHandler Closing;
#pragma warning restore 

        /// <summary>
        /// Null-object default, so AsyncCancelClose works before CreateBrowser has built the real
        /// handler from the callback registry.
        /// </summary>
        private OnClosingEventHandler asyncOnClosingEventHandler = new NullOnClosingEventHandler();
        /// <summary>
        /// Null-object default that CreateBrowser replaces. Until then, the four ExecuteScript
        /// methods and the nav-state forwarding reach a delegate that is not bound to the registry.
        /// </summary>
        private ScriptBuilderDelegate scriptBuilderDelegate = new NullScriptBuilderDelegate();
        /// <summary>
        /// Each entry has the form "namespace.name". A HashSet records a repeatedly used name once,
        /// so WriteOutLog reports which names were touched, not how often.
        /// </summary>
        private readonly HashSet<string> propertyUsage = new HashSet<string>();

        public IntPtr AppHwnd { get; set; }
        public string LocalExchange { get; set; }

        public delegate void LoadToolbarHandler(String title);
        public delegate void SetStatusBarHandler(bool isVisible);

        /// <summary>
        /// The setter also pushes the new logger into the current workstationFunctions, because
        /// that object keeps its own reference to a logger.
        /// </summary>
        public IAtlasLogger AtlasLogger
        {
            get
            {
                return _atlasLogger;
            }
            set
            {
                _atlasLogger = value;
                workstationFunctions.AtlasLogger = value;
            }
        }

        /// <summary>
        /// Reads and writes go to zoomState, which SetupBrowserActionsNotary creates during
        /// ReadyJSSettings. Zoom is therefore usable only after settings have been loaded.
        /// </summary>
        public double ZoomLevel {
            get
            {
                return zoomState.ZoomLevel;
            }
            set
            {
                zoomState.ZoomLevel = value;
            }
        }

        public bool AreDevOptionsEnabled {
            get
            {
                // Returns false while no configuration has been loaded.
                return config?.EnableDevOptions ?? false;
            }
        }

        /// <summary>
        /// Fills every public delegate and function slot with a null-object implementation, so the
        /// control is consistent before LoadSettings replaces them with versions bound to the host
        /// application.
        /// </summary>
        public BrowserWindow()
        {
            // These two timers measure time to the browser's AfterCreated and LoadEnded events.
            // browser_AfterCreated and browser_LoadEnded stop them.
            onAfterCreatedTimer = BrowserTimerFactory.Create("BrowserWindow created");
            onLoadEndTimer = BrowserTimerFactory.Create("BrowserWindow loaded");

            HostApplicationSettings = new HostSettingsPropertyMapper(new NullHostApplicationSettings());

            ShortcutMenuFunctions = new ShortcutMenuFunctions(new NullShortcutMenuFunctionsDelegate());
            BroadcastMenuFunctions = new BroadcastMenuFunctions(new NullBroadcastMenuFunctionsDelegate());
            BroadcastChannelsFunctions = new BroadcastChannelsFunctions(new NullBroadcastChannelsWrapper());
            ShareMenuFunctions = new ShareMenuFunctions(new NullShareMenuWrapper());
            PostMessageFunctions = new PostMessage(new NullPostMessageDelegate());

            InitializeComponent();
            IsRefreshing = false;

            // Keeps arrow-key directional navigation within this control instead of letting it
            // move out to neighbouring WPF elements.
            KeyboardNavigation.SetDirectionalNavigation(this, KeyboardNavigationMode.Contained);
            PrintSettings = new PrintSettings();
            this.CurrentPortfolioDelegate = new NullCurrentPortfolioDelegate();
            this.ActiveSymbolsObservable = new NullSymbolsObservable();
            this.BroadcastSymbolsDelegate = new NullBroadcastSymbolsDelegate();
        }

        public bool IsRefreshing { get; private set; }

        private string GetEventNamespace()
        {
            return JSNamespace.PromisesControllerEvents;
        }

        /// <summary>
        /// Sends the updated app state to the page's OnArgsLoaded callback in the controller
        /// namespace. The dictionary is converted without changing key casing. If no callback is
        /// registered it does nothing, and errors are logged rather than thrown to
        /// UpdateFromAppState.
        /// </summary>
        public void ArgsLoaded(IDictionary<string, object> appState)
        {
            try
            {
                var callback = jsEventCallbackRegistry.Get(JSEventNames.OnArgsLoaded, GetEventNamespace());
                if (callback == null) return;

                var args = JavaScriptObjectBuilder.FromObjectWithNoSpecialCasing(appState);
                callback.Execute(new object[] { args });
            }
            catch (Exception e)
            {
                Log.Error("Error executing new args loaded handler function", e);
            }
        }

        /// <summary>
        /// The local variable hides the onSaveExecutor field, so each call builds a new executor
        /// from the factory. The page's OnSave callback runs only if one is registered.
        /// </summary>
        public void ExecuteOnSaveEventCallback()
        {
            var onSaveExecutor = OnSaveEventExecutorFactory.Create();
            var callback = jsEventCallbackRegistry.Get(JSEventNames.OnSave, GetEventNamespace());
            if (callback != null)
            {
                onSaveExecutor.ExecuteCallback(callback);
            }
        }

        /// <summary>
        /// This synchronous check never cancels a close. Cancellation decided by the page goes
        /// through AsyncCancelClose.
        /// </summary>
        public bool CancelClose()
        {
            return false;
        }

        public bool AsyncCancelClose()
        {
            // Asks the handler built from the callback registry in CreateBrowser whether the page
            // wants to cancel. Before that, the null handler answers.
            return asyncOnClosingEventHandler.CancelClose();
        }

        /// <summary>
        /// Called once, from CreateBrowser after the control exists. The wfHost guard there
        /// prevents these handlers from being subscribed twice.
        /// </summary>
        private void AddBrowserHandlers()
        {
            browser.TitleChanged += browser_TitleChanged;
            browser.AddressChanged += browser_AddressChanged;
            browser.FunctionCalled += browser_FunctionCalled;
            // Promise calls are marshalled onto the UI thread synchronously with
            // Dispatcher.Invoke, so jsPromiseRegistry is only used from that thread. The other
            // handlers run on whatever thread raises the event.
            browser.PromiseFunctionCalled += (sender, args) => Dispatcher.Invoke(() => browser_PromiseFunctionCalled(sender, args));
            browser.LoadEnded += browser_LoadEnded;
            browser.LoadStarted += browser_LoadStarted;
            browser.LoadFailed += browser_LoadFailed;
            browser.JavaScriptConsoleMessage += browser_JavaScriptConsoleMessage;
            browser.PrintOptions += browser_PrintOptions;
            browser.Close += browser_Close;
            browser.PopupCreated += browser_PopupCreated;
            browser.DownloadStarted += browser_DownloadStarted;

            browser.StatusChanged += browser_StatusChanged;
            browser.NavStateChanged += browser_NavStateChanged;
            browser.FocusSet += browser_SetFocus;
            browser.PropertyGet += browser_PropertyGet;
            browser.PropertySet += browser_PropertySet;
            browser.AsyncPropertyGet += browser_PropertyGetAsync;
            browser.AsyncPropertySet += browser_PropertySetAsync;
            browser.EventGet += browser_EventGet;
            browser.EventSet += browser_EventSet;
            browser.JSContextReleased += browser_JSContextReleased;
            browser.AfterCreated += browser_AfterCreated;

            // The control subscribes to its own NavStateChanged event. The third argument passed
            // on is the isLoading flag, which tells the script builder delegate when loading state
            // changes.
            NavStateChanged += (canGoBack, canGoForward, navStateChanged) => scriptBuilderDelegate.OnNavStateChanged(navStateChanged);
        }

        private void browser_DownloadStarted(object sender, _DBrowserEvents_DownloadStartedEvent e)
        {
            // Downloads whose object is not an IDownloader are ignored and left with their
            // existing cancel value.
            var downloader = e.downloader as IDownloader;
            if (downloader == null) return;
            // Allows the download, then hands the downloader, the configured auto-launch
            // extensions and the server filename to a new DownloadController.
            e.cancel = false;
            new DownloadController(downloader, config.AutoLaunchExtensions, e.serverFilename);

        }

        public delegate void StatusChangedHandler(String status);
        public event StatusChangedHandler StatusChanged;

        private void browser_StatusChanged(object sender, _DBrowserEvents_StatusChangedEvent e)
        {
            OnStatusChanged(e.text);
        }

        /// <summary>
        /// Raises StatusChanged directly on the UI thread, or through a synchronous
        /// Dispatcher.Invoke from any other thread, so subscribers always run on the dispatcher.
        /// </summary>
        private void OnStatusChanged(String status)
        {
            if (StatusChanged != null)
            {
                if (Dispatcher.CheckAccess())
                    StatusChanged(status);
                else
                    Dispatcher.Invoke(() => StatusChanged(status));
            }
        }

        public delegate void NavStateChangedHandler(bool canGoBack, bool canGoForward, bool isLoading);
        public event NavStateChangedHandler NavStateChanged;
        private void browser_NavStateChanged(object sender, _DBrowserEvents_NavStateChangedEvent e)
        {
            OnNavStateChanged(e.canGoBack, e.canGoForward, e.isLoading);
        }

        /// <summary>
        /// Unlike OnStatusChanged, this is raised on the calling thread without dispatcher
        /// marshalling.
        /// </summary>
        private void OnNavStateChanged(bool canGoBack, bool canGoForward, bool isLoading)
        {
            if (NavStateChanged != null)
            {
                NavStateChanged(canGoBack, canGoForward, isLoading);
            }
        }

        /// <summary>
        /// A close request from the page does not dispose at once. It starts the timed close, which
        /// later reaches WindowClosing on the UI thread.
        /// </summary>
        private void browser_Close(object sender, EventArgs e)
        {
            TimedClose();
        }

        internal void StartDownload(String url)
        {
            browser.StartDownload(url);
        }

        /// <summary>
        /// Runs once per control: a non-null wfHost means the browser already exists, so a later
        /// LoadConfiguration reuses it. Any exception is logged by message only. If it fails after
        /// wfHost is assigned, later calls still return early.
        /// </summary>
        private void CreateBrowser()
        {
            using (BrowserTimerFactory.Create("Browser ActiveX control created"))
            {
                if (wfHost != null)
                    return;
                try
                {
                    wfHost = GetWinformHost();

                    // The order matters. The control must exist before axBrowserFunctions and the
                    // event executor wrap it, and the registry-backed executor, closing handler
                    // and script delegate must exist before the page can raise events.
                    browser = BrowserAxHost.Create(config);
                    wfHost.Child = browser;
                    browser.CreateControl();
                    axBrowserFunctions = AxBrowserMpFunctionsFactory.Create(browser);
                    CreateJSRegistries();
                    CreateEventExecutor();
                    CreateOnClosingEventHandlers();
                    CreateScriptBuilderDelegate();
                    // Replaces the null symbols observable with a real updater. This happens
                    // before the private LoadSettings calls SetSymbolsDelegate, so the broadcast
                    // delegate attaches to this updater.
                    CreateActiveSymbolsUpdater();

                    mainWindow.Children.Add(wfHost);

                    // A caller may set ContextMenuHandler beforehand. Only the default handler
                    // created here is subscribed to OnContextMenuCreated.
                    if (ContextMenuHandler == null)
                    {
                        ContextMenuHandler = new BelreVo.Platform.Browser.Settings.ContextMenuHandler(this, browser);
                        ContextMenuHandler.ContextMenuCreated += OnContextMenuCreated;
                    }

                    AddBrowserHandlers();
                    // When the browser gives up focus by tabbing out, WPF's keyboard input site is
                    // told to move to the previous or next tab stop, depending on the reverse
                    // flag.
                    browser.FocusTaken += (sender, e) => ((System.Windows.Interop.IKeyboardInputSink)wfHost).KeyboardInputSite.OnNoMoreTabStops(new TraversalRequest(e.reverse ? FocusNavigationDirection.Previous : FocusNavigationDirection.Next));
                }
                catch (Exception e)
                {
                    Log.Error(e.Message);
                }   
            }
        }

        public void CreateScriptBuilderDelegate()
        {
            scriptBuilderDelegate = ScriptBuilderDelegateFactory.Create(this.jsEventCallbackRegistry);
        }

        /// <summary>
        /// These four script actions forward to the script builder delegate. Before CreateBrowser
        /// runs, that is the null delegate.
        /// </summary>
        public void ExecuteScriptPDFAction(ScriptBuilderInfo scriptInfo)
        {
            this.scriptBuilderDelegate.ExecuteScriptPDFAction(scriptInfo);
        }

        public void ExecuteScriptPrintAction(ScriptBuilderInfo scriptInfo)
        {
            this.scriptBuilderDelegate.ExecuteScriptPrintAction(scriptInfo);
        }

        public void ExecuteScriptSpreadSheetAction(ScriptBuilderInfo scriptInfo)
        {
            this.scriptBuilderDelegate.ExecuteScriptSpreadSheetAction(scriptInfo);
        }

        public void ExecuteScriptDocumentAction(ScriptBuilderInfo scriptInfo)
        {
            this.scriptBuilderDelegate.ExecuteScriptDocumentAction(scriptInfo);
        }

        private void CreateOnClosingEventHandlers()
        {
            asyncOnClosingEventHandler = AsyncOnClosingEventHandlerFactory.Create(jsEventCallbackRegistry);
        }

        private void CreateEventExecutor()
        {
            // The executor factory is bound to this browser and to the shared callback registry.
            // Its options come from GetEventExecutorOptions, which reads config.
            var eventExecutorFactoryFactory = new BrowserEventExecutorFactory(browser, jsEventCallbackRegistry);
            eventExecutor = eventExecutorFactoryFactory.Create(GetEventExecutorOptions());
        }

        /// <summary>
        /// Needs axBrowserFunctions and eventExecutor from CreateBrowser. It captures whatever
        /// ActiveSymbolsObservable holds at call time, which after CreateBrowser is the
        /// ActiveSymbolsUpdater.
        /// </summary>
        private void CreateReportRefresher()
        {
            var refreshStrategyOptions = new BrowserRefreshStrategyOptions(config);
            var refreshStrategy = RefreshStrategyFactory.Create(axBrowserFunctions, eventExecutor, refreshStrategyOptions);
            reportRefresher = new ReportRefresher(refreshStrategy, this.ActiveSymbolsObservable);
        }

        /// <summary>
        /// Passes the JavaScript API switch and the refresh command prefix and suffix from config.
        /// Events are looked up in the controller events namespace.
        /// </summary>
        private EventExecutorOptions GetEventExecutorOptions()
        {
            return new EventExecutorOptions
            {
                DisableJavascriptApi = config.DisableJavascriptApi,
                RefreshCmdPrefix = config.RefreshCmdPrefix,
                RefreshCmdSuffix = config.RefreshCmdSuffix,
                NamespaceName = GetEventNamespace()
            };
        }

        /// <summary>
        /// A null configuration or a false SizeToContent selects the keyboard-aware host. Only an
        /// explicit SizeToContent selects the host that sizes to its content.
        /// </summary>
        private WindowsFormsHost GetWinformHost()
        {
            if (config != null && config.SizeToContent)
            {
                return new ContentSizingWindowsFormsHost();
            }
            else
            {
                return new KeyboardAwareWindowsFormsHost();
            }
        }

        /// <summary>
        /// The popup's configuration is derived from this window's config and the new popup
        /// browser, then handed to a subscriber or to the fallback window in OnPopupCreated.
        /// </summary>
        private void browser_PopupCreated(object sender, _DBrowserEvents_PopupCreatedEvent e)
        {
            var popupFeatures = new PopupFeatures(e);
            var popupConfig = config.CreatePopupConfiguration(e.popupBrowser);
            OnPopupCreated(popupConfig, popupFeatures);
        }

        private void browser_JavaScriptConsoleMessage(object sender, _DBrowserEvents_JavaScriptConsoleMessageEvent e)
        {
            OnConsoleMessageReceived(e.level, e.message, e.sourceString, e.line);
        }

        private void browser_PrintOptions(object sender, _DBrowserEvents_PrintOptionsEvent e)
        {
            // The settings object edits the event arguments in place through ref, so its print
            // options are returned to the browser.
            PrintSettings.ApplyPrintSettings(ref e);
        }

        /// <summary>
        /// Stores the configuration before running startup. With a null configuration, startup
        /// returns at once and no browser is created.
        /// </summary>
        public void LoadConfiguration(BelreVo.Platform.Browser.Settings.BrowserConfiguration config)
        {
            this.config = config;
            DoStartupFromConfiguration();
        }
 
        /// <summary>
        /// Builds every JavaScript-facing object and registers them. This must follow
        /// CreateBrowser, because it uses browser, eventExecutor and axBrowserFunctions. It must
        /// also follow the delegate setup, because SymbolFunctions captures the portfolio delegate
        /// and symbols observable current at this moment.
        /// </summary>
        public void ReadyJSSettings(BrowserState browserState, CustomConfiguration customArguments,
            NavigationProperties navigationProperties, ApplicationDirtyState applicationDirtyState)
        {
            SetupBrowserActionsNotary(browserState);

            navigationPropertiesDispatcher = new NavigationPropertiesDispatcher(jsEventCallbackRegistry, propertyManager,
                navigationProperties);
            applicationStatesDispatcher = new ApplicationDirtyStateDispatcher(this.propertyManager, applicationDirtyState);
            this.jsCustomArguments = new JSCustomArguments(customArguments);
            this.jsState = new JSState(browserState);
            this.browserUtilityFunctions = new BrowserUtilityFunctions(this);
            // Replaces the constructor's placeholder with an instance stamped with
            // config.AppLogStamp and the logger current at this point.
            this.workstationFunctions = new WorkstationFunctions(config.AppLogStamp, AtlasLogger);
            this.notificationTriggerFunctions = new NotificationTrigger();
            this.clipboardFunctions = ClipboardFunctionsFactory.Create();
            this.deprecatedFunctions = new DeprecatedFunctions(browser);
            this.debugFunctions = new DebugFunctions(browser);
            this.visibilityFunctions = new VisibilityFunctions(new WindowVisibilityMonitorImpl(this));
            this.symbolFunctions = new SymbolFunctions(this.CurrentPortfolioDelegate, this.ActiveSymbolsObservable);
            this.runAppFunctions = new RunAppFunctions();

            browser.DisableJavascriptApi(config.DisableJavascriptApi);

            using (BrowserTimerFactory.Create("JS API registered"))
            {
                RegisterApi();
            }
        }

        /// <summary>
        /// Subscribes OnPortfoliosSet to the new delegate, so portfolio changes from the host are
        /// forwarded to the page.
        /// </summary>
        public void SetPortfolioDelegate(CurrentPortfolioDelegate currentPortfolioDelegate)
        {
            this.CurrentPortfolioDelegate = currentPortfolioDelegate;
            this.CurrentPortfolioDelegate.PortfoliosUpdated += OnPortfoliosSet;
        }

        /// <summary>
        /// Links symbols both ways: broadcasts from the delegate are written into the observable,
        /// and the observable also reports its symbols back to the delegate as an observer.
        /// </summary>
        public void SetSymbolsDelegate(BroadcastSymbolsDelegate broadcastSymbolsDelegate)
        {
            this.BroadcastSymbolsDelegate = broadcastSymbolsDelegate;
            this.BroadcastSymbolsDelegate.SymbolsBroadcast += this.ActiveSymbolsObservable.SetSymbols;
            this.ActiveSymbolsObservable.AddSymbolObserver(this.BroadcastSymbolsDelegate);
        }

        private void CreateActiveSymbolsUpdater()
        {
            // Uses a locale delegate over this control and the configured support for multiple
            // identifiers.
            this.ActiveSymbolsObservable = new ActiveSymbolsUpdater(new LocaleDelegateImpl(this), config.SupportsMultipleIds);
        }

        /// <summary>
        /// The report refresher and zoom state must exist first, because the browser actions wrap
        /// both of them together with the executor. The notary then exposes those actions to the
        /// page.
        /// </summary>
        private void SetupBrowserActionsNotary(BrowserState browserState)
        {
            CreateReportRefresher();
            zoomState = new ZoomState(browserState, axBrowserFunctions);
            browserActions =
                BrowserActionsFactory.Create(axBrowserFunctions, eventExecutor, reportRefresher, zoomState);
            browserActionsNotary = new BrowserActionsNotary(browserActions);
        }

        /// <summary>
        /// Runs only with a configuration. It clears promise, property and callback registries so
        /// nothing from an earlier page or configuration survives, then applies the Disable* flags
        /// inverted and sets up authentication.
        /// </summary>
        private void DoStartupFromConfiguration()
        {
            if (config == null)
            {
                return;
            }

            CreateBrowser();

            jsPromiseRegistry.Reset();
            propertyManager.Clear();
            jsEventCallbackRegistry.Clear();

            browser.EnableFindFeature = !config.DisableFindFeature;
            browser.EnableErrorPageLoadFeature = !config.DisableErrorPages;

            SetAuthentication(config.AuthenticationMethod);
        }
        
        public void ShowFindDialog()
        {
            browser.ShowFindDialog();
        }

        /// <summary>
        /// With AUTH_NONE nothing is sent to the browser. AUTH_BASIC sends the configured
        /// authorization header as its only datum. Every other type, including the AUTH_OTP used
        /// for broker URLs, sends an empty array.
        /// </summary>
        private void SetAuthentication(AuthType authType)
        {
            if (authType == AuthType.AUTH_NONE)
            {
                Log.Info("No authentication being made");
                return;
            }
            object[] authData = new object[0];
            if(authType == AuthType.AUTH_BASIC)
            {
                authData = new object[] {config.AuthorizationHeader};
            }
            browser.SetAuthentication(authType, authData);
        }

        /// <summary>
        /// Returns an empty string when no service name is configured or when any step fails, which
        /// lets LoadInitialUrl fall back to the app URL. Example: a broker URL "base/" with
        /// location "/page" yields "base/page", because trailing and leading slashes are collapsed
        /// to one.
        /// </summary>
        private string GetServiceURLThroughBroker()
        {
            if (String.IsNullOrEmpty(config.ServiceName))
                return String.Empty;

            try
            {
                var serviceBroker = new ServiceBrokerClass();
                var brokerServiceUrl = serviceBroker.Url(config.ServiceName);
                // An empty broker reply is thrown here and caught below, so it ends in a logged
                // error and an empty result.
                if (String.IsNullOrEmpty(brokerServiceUrl))
                    throw new ArgumentException("Invalid service name provided", config.ServiceName);

                var slashChar = '/';
                var buildUrl = new StringBuilder(brokerServiceUrl.TrimEnd(slashChar));
                buildUrl.Append("/");
                // With TrackUrlChanges and a saved _URL_PATH in the browser state, the saved path
                // is appended in place of ServiceLocation, so the previously visited page is
                // reopened.
                if (config.TrackUrlChanges && browserState.ContainsKey("_URL_PATH"))
                {
                    buildUrl.Append(browserState.GetValue("_URL_PATH").ToString().TrimStart(slashChar));
                }
                else
                {
                    buildUrl.Append(config.ServiceLocation.TrimStart(slashChar));
                }
                return buildUrl.ToString();
            }
            catch(Exception ex)
            {
                Log.Error("Error retrieving service URL through the broker", ex);
                return String.Empty;
            }
        }

        /// <summary>
        /// Popups return without loading anything here. A broker URL is loaded with OTP
        /// authentication and post data but no headers. Otherwise the full app URL is loaded with
        /// post data and headers, and nothing is loaded when that URL is empty too.
        /// </summary>
        public void LoadInitialUrl()
        {
            if (config.IsPopup)
                return;

            var serviceURL = GetServiceURLThroughBroker();
            if(!String.IsNullOrEmpty(serviceURL))
            {
                SetAuthentication(AuthType.AUTH_OTP);
                browser.LoadUrl(serviceURL, config.AppPostParam);
            }else
            {
                var appUrl = config.GetFullAppURL();
                if (!String.IsNullOrEmpty(appUrl))
                {
                    browser.LoadUrl(appUrl, config.AppPostParam, config.Headers);
                }
            }
        }   

        /// <summary>
        /// Skipped only when both name and url are empty. The recorded names are joined with
        /// commas, so {"a.b", "c.d"} gives "a.b,c.d", in HashSet order.
        /// </summary>
        public void WriteOutLog(string name, string url)
        {
            if (String.IsNullOrEmpty(name) && String.IsNullOrEmpty(url))
                return;

            var propertyData = new Dictionary<String, String>
            {
                { "Properties", String.Join(",", this.propertyUsage.ToArray()) },
                { "AppName", name },
                { "URL", url }
            };

            Log.Usage("JavaScriptAPI", propertyData);
            runAppFunctions.LogUsage(name, url);
        }

        /// <summary>
        /// Called from every page-facing property, event and function handler. The result is the
        /// set that WriteOutLog later reports.
        /// </summary>
        public void LogProperty(string propertyName, string namespaceName)
        {
            string fullProperty = namespaceName + "." + propertyName;
            propertyUsage.Add(fullProperty);
        }

        public void ExecuteJavaScript(String javaScript)
        {
            browser.Execute(javaScript);
        }

        public void Stop()
        {
            browser.StopLoad();
        }

        public void Reload()
        {
            browser.Reload();
        }

        public void ForceReload()
        {
            browser.ForceReload();
        }

        /// <summary>
        /// Unlike Reload, this goes through the report refresher's strategy, which may run a
        /// JavaScript refresh command rather than reload the page.
        /// </summary>
        public void Refresh()
        {
            reportRefresher.RefreshFromUserInteraction();
        }

        public void GoBack()
        {
            browser.GoBack();
        }

        public void GoForward()
        {
            browser.GoForward();
        }

        public void Undo()
        {
            browser.Undo();
        }

        public void Redo()
        {
            browser.Redo();
        }

        public void Cut()
        {
            browser.Cut();
        }

        public void Copy()
        {
            browser.Copy();
        }

        public void Delete()
        {
            browser.Delete();
        }

        public void SelectAll()
        {
            browser.SelectAll();
        }

        public void Paste()
        {
            browser.Paste();
        }

        public void ViewSource()
        {
            browser.ViewSource();
        }

        public void LaunchInspector()
        {
            browser.LaunchInspector();
        }

        public bool CanGoBack
        {
            get
            {
                return browser.CanGoBack;
            }
        }

        public bool CanGoForward
        {
            get
            {
                return browser.CanGoForward;
            }
        }

        /// <summary>
        /// Download and the other host commands below fire the matching JavaScript event through
        /// the executor. What happens with no registered callback is left to the executor.
        /// </summary>
        public void Download()
        {
            eventExecutor.Execute(JSEventNames.OnDownload);
        }

        public void DownloadMultiple()
        {
            eventExecutor.Execute(JSEventNames.OnDownloadMulti);
        }

        public void DownloadMultipleReports()
        {
            eventExecutor.Execute(JSEventNames.OnDownloadMultiReports);
        }

        public void SetFocusOnIdentifierWidget()
        {
            eventExecutor.Execute(JSEventNames.OnSetFocusOnIdentifierWidget);
        }

        /// <summary>
        /// Maps host action names to page events. "On Message" is different: it sends the payload
        /// to every callback in the public namespace and logs each callback's failure separately,
        /// so one failure does not stop the rest. Unknown actions and a null callback list do
        /// nothing.
        /// </summary>
        public void Action(string action, string payload)
        {
            switch (action)
            {
                case "Edit Tab":
                    eventExecutor.Execute(JSEventNames.OnEditTab);
                    break;
                case "Add Sub Tab":
                    eventExecutor.Execute(JSEventNames.OnAddSubTab);
                    break;
                case "Restore Tab":
                    eventExecutor.Execute(JSEventNames.OnRestoreTab);
                    break;
                case "Fit To Screen":
                    eventExecutor.Execute(JSEventNames.OnFitToScreen);
                    break;
                case "RT Reconnect":
                    eventExecutor.Execute(JSEventNames.OnRTReconnect);
                    break;
                case "On Message":
                    var callbacks = jsEventCallbackRegistry.GetAll(JSEventNames.OnMessage, JSNamespace.PublicPromisesControllerEvents);
                    if (callbacks == null) return;
                    foreach (var callback in callbacks)
                    {
                        try
                        {
                            callback.Execute(new object[] { payload });
                        }
                        catch (Exception e)
                        {
                            Log.Error("Error executing On Message handler function", e);
                        }
                    }
                    break;
                default:
                    break;
            }
        }

        /// <summary>
        /// Printing goes through the executor's OnPrint, not through a named event.
        /// </summary>
        public void Print()
        {
            eventExecutor.OnPrint();
        }

        /// <summary>
        /// Zoom moves in steps of 1.0 from the current level, and ZoomReset returns it to 0.0.
        /// ZoomState decides how a level is applied to the browser.
        /// </summary>
        public void ZoomIn()
        {
            zoomState.ZoomLevel += 1.0;
        }

        public void ZoomOut()
        {
            zoomState.ZoomLevel -= 1.0;
        }

        public void ZoomReset()
        {
            zoomState.ZoomLevel = 0.0;
        }

        /// <summary>
        /// Calls the page's OnRefreshData callback directly with no arguments, bypassing the
        /// executor. Errors are logged and not rethrown.
        /// </summary>
        public void RefreshData()
        {
            try
            {
                var callback = jsEventCallbackRegistry.Get(JSEventNames.OnRefreshData, GetEventNamespace());
                if (callback != null)
                {
                    callback.Execute(new object[0]);
                }
            }
            catch (Exception e)
            {
                Log.Error("Error executing onRefreshData", e);
            }
        }

        public void PrintMultiple()
        {
            eventExecutor.Execute(JSEventNames.OnPrintMulti);
        }

        /// <summary>
        /// Stores the caller's objects, then builds a second configuration, state and custom
        /// arguments from appState and passes both sets to the private LoadSettings. That method
        /// overwrites browserApp with the same value, and this.browserState keeps the caller's
        /// state, to which StateChanged is attached.
        /// </summary>
        public void LoadFromAppState(IDictionary<string, object> appState,
            BelreVo.Platform.Browser.Settings.BrowserConfiguration browserConfiguration, BrowserState browserState, CustomConfiguration customConfiguration,
            BrowserApplicationInterface browserApp, NavigationProperties navigationProperties, ApplicationDirtyState dirtyState)
        {
            this.browserApp = browserApp;
            this.browserState = browserState;
            this.customConfiguration = customConfiguration;
            this.browserConfiguration = browserConfiguration;

            BelreVo.Platform.Browser.Settings.BrowserConfiguration config;
            BrowserState state;
            CustomConfiguration args;

            using (BrowserTimerFactory.Create("Browser model created, component library parsed"))
            {
                config = new BelreVo.Platform.Browser.Settings.BrowserConfiguration(appState);
                // The combined state decorator is built from the raw app state dictionary, as the
                // popup path also does with an empty one.
                state = new CombinedBrowserStateDecorator(appState);
                args = new Settings.CustomConfiguration(appState);
            }

            LoadSettings(config, state, args, browserConfiguration, browserState, customConfiguration, browserApp,
                navigationProperties, dirtyState);

            if (this.browserState != null)
            {
                this.browserState.StateChanged += OnStateChanged;
            }
        }

        /// <summary>
        /// Any change to the caller's browser state marks the host application as dirty. Nothing
        /// happens when no application was supplied.
        /// </summary>
        private void OnStateChanged()
        {
            if (browserApp != null)
            {
                browserApp.ApplicationDirty = true;
            }
        }

        /// <summary>
        /// Used by popups and other callers without app state. The same configuration, state and
        /// arguments fill both parameter sets, and navigation properties and dirty state are null
        /// objects.
        /// </summary>
        public void LoadSettings(
            BelreVo.Platform.Browser.Settings.BrowserConfiguration config, BrowserState state, CustomConfiguration args,
            BrowserApplicationInterface browserApp, PopupFeatures popupFeatures = null,
            LoadToolbarHandler loadToolbar = null, SetStatusBarHandler statusbar = null)
        {
            this.browserConfiguration = config;
            this.browserState = state;
            this.customConfiguration = args;
            this.navigationProperties = new NullNavigationProperties();
            this.dirtyState = new NullApplicationDirtyState();
            LoadSettings(config, state, args, browserConfiguration, browserState, customConfiguration, browserApp,
                this.navigationProperties, this.dirtyState, popupFeatures, loadToolbar, statusbar);
        }

        /// <summary>
        /// The order is: create the browser, build host settings, replace the function notaries and
        /// delegates from the host application, load the toolbar, register the JavaScript API, load
        /// the first URL, and show the status bar.
        /// </summary>
        private void LoadSettings(BelreVo.Platform.Browser.Settings.BrowserConfiguration config, BrowserState state, CustomConfiguration args,
            BelreVo.Platform.Browser.Settings.BrowserConfiguration browserConfiguration, BrowserState browserState, CustomConfiguration customConfiguration,
            BrowserApplicationInterface browserApp, NavigationProperties navigationProperties, ApplicationDirtyState dirtyState, PopupFeatures popupFeatures = null, 
            LoadToolbarHandler loadToolbar = null,SetStatusBarHandler statusbar = null)
        {
            this.browserApp = browserApp;
            this.loadToolbar = loadToolbar;

            LoadConfiguration(config);
            // Must come before ReadyJSSettings, because RegisterApi wraps HostApplicationSettings
            // in the HostSettingsDispatcher.
            HostApplicationSettings = CreateHostSettings(browserApp, browserConfiguration);

            this.ShortcutMenuFunctions  = ShortcutMenuFunctionsFactory.Create(browserApp);
            this.BroadcastMenuFunctions = BroadcastMenuFunctionsFactory.Create(browserApp);
            this.BroadcastChannelsFunctions = BroadcastChannelsFunctionsFactory.Create(browserApp);
            this.ShareMenuFunctions = ShareMenuFunctionsFactory.Create(browserApp);
            this.PostMessageFunctions = PostMessageFunctionsFactory.Create(browserApp);
            // These must be set before ReadyJSSettings, because SymbolFunctions captures both
            // delegates when it is constructed.
            SetPortfolioDelegate(CurrentPortfolioDelegateFactory.Create(this.browserApp));
            SetSymbolsDelegate(BroadcastSymbolsDelegateFactory.Create(this.browserApp, config));

            // The toolbar loads when there are no popup features or the popup asks for a toolbar,
            // and only if a loader was supplied.
            if ((popupFeatures == null || popupFeatures.ToolBarVisible) && loadToolbar != null)
            {
                loadToolbar(browserConfiguration.Toolbar);
            }

            ReadyJSSettings(browserState, customConfiguration, navigationProperties, dirtyState);
            LoadInitialUrl();
            if(statusbar != null)
                statusbar(!(this.browserConfiguration.HideStatusBar));
            
        }

        /// <summary>
        /// Requires a previous LoadFromAppState or LoadSettings, because all four objects are
        /// dereferenced. The page is notified through OnArgsLoaded only after state, arguments and
        /// both configurations have been updated.
        /// </summary>
        public void UpdateFromAppState(IDictionary<string, object> appState)
        {
            this.browserState.UpdateState(appState);
            this.customConfiguration.MergeFromAppState(appState);
            this.browserConfiguration.Update(appState);
            this.config.Update(appState);
            ArgsLoaded(appState);
        }

        /// <summary>
        /// Builds host settings from browserApp's HostApplicationSettings, or from null when no
        /// application is set.
        /// </summary>
        private BelreVo.Platform.Browser.Settings.HostSettings CreateHostSettings()
        {
            var hostApplicationSettings = (browserApp != null) ? browserApp.HostApplicationSettings : null;
            return new HostSettingsFactory(hostApplicationSettings).Create();
        }

        private BelreVo.Platform.Browser.Settings.HostSettings CreateHostSettings(BrowserApplicationInterface browserApp,
            BelreVo.Platform.Browser.Settings.BrowserConfiguration browserConfiguration)
        {
            var hostApplicationSettings = (browserApp != null) ? browserApp.HostApplicationSettings : null;
            return new HostSettingsFactory(hostApplicationSettings).Create();
        }

        /// <summary>
        /// When addHistoryEntry is set, it navigates to about:blank before loading the HTML. The
        /// HTML is then shown under displayUrl.
        /// </summary>
        public void LoadString(String html, String displayUrl, bool addHistoryEntry)
        {
            if (addHistoryEntry)
            {
                browser.LoadUrl("about:blank");
            }
            browser.LoadSourceString(html, displayUrl);
        }

        public void LoadUrl(string url, string postData = "", string headers = "")
        {
            browser.LoadUrl(url, postData, headers);
        }

        /// <summary>
        /// Converts host portfolios to an array and calls the page's OnSetActivePortfolios callback
        /// asynchronously. Nothing is sent when no callback is registered.
        /// </summary>
        private void OnPortfoliosSet(IEnumerable<Dictionary<String, object>> portfolios, PortfolioSource source)
        {
            // We don't want to send back the original portfolios received from the webpage
            if (source == PortfolioSource.BROWSER) return;

            var ns = JSNamespace.PromisesPortfolioEvents;
            var callback = this.jsEventCallbackRegistry.Get(JSEventNames.OnSetActivePortfolios, ns);
            if (callback == null) return;

            object[] data = {
                   PortfolioConversions.DictionaryToArray(portfolios)
               };
            AsyncExecute(JSEventNames.OnSetActivePortfolios, callback, data);
        }

        /// <summary>
        /// Doubles as the created-once flag for CreateBrowser.
        /// </summary>
        private WindowsFormsHost wfHost;

        public object WinFormsHost
        {
            get
            {
                return wfHost;
            }
        }

        /// <summary>
        /// Replaced on each TimedClose, which keeps only the latest timer.
        /// </summary>
        Timer closeTimer = null;

        delegate void WindowClosingDelegate();

        /// <summary>
        /// Starts a one-shot 100 ms timer. Its Elapsed event runs on a thread-pool thread, so
        /// CloseTimer posts WindowClosing to the dispatcher rather than calling it directly.
        /// </summary>
        internal void TimedClose()
        {
            closeTimer = new Timer(JS_CLOSE_TIMEOUT);
            closeTimer.Elapsed += CloseTimer;
            closeTimer.Enabled = true;
            closeTimer.AutoReset = false;
        }

        private void CloseTimer(object sender, ElapsedEventArgs e)
        {
            Dispatcher.BeginInvoke(new WindowClosingDelegate(WindowClosing));
        }
        
        public delegate void RequestClosingHandler();
        public event RequestClosingHandler RequestClosing;

        /// <summary>
        /// A subscribed RequestClosing handler takes over the close. Without one, only the browser
        /// control is disposed.
        /// </summary>
        private void WindowClosing()
        {
            if (RequestClosing != null)
            {
                RequestClosing();
            }
            else
            {
                DisposeBrowser();
            }
        }

        /// <summary>
        /// Disposes only a browser that exists and is neither disposed nor disposing, so repeated
        /// calls, such as from a popup's Closed handler, are harmless.
        /// </summary>
        public void DisposeBrowser()
        {
            if (browser != null && 
                !browser.IsDisposed &&
                !browser.Disposing)
            {
                browser.Dispose();
            }
        }

        public delegate void BrowserWindowSizeChangedHandler(double width, double height);
        public event BrowserWindowSizeChangedHandler BrowserWindowSizeChanged;

        /// <summary>
        /// Only raises BrowserWindowSizeChanged; the host decides whether to resize.
        /// </summary>
        internal void ResizeTo(double width, double height)
        {
            if (BrowserWindowSizeChanged != null)
            {
                BrowserWindowSizeChanged(width, height);
            }
        }

        /// <summary>
        /// On hide, it saves the browser size and moves it to position zero. On a later show, it
        /// restores the saved size only if the browser reports 0 by 0. It then always gives the
        /// browser focus and fires OnVisible or OnHidden to the page.
        /// </summary>
        private void OnIsVisibleChanged()
        {
            bool hasFocus = true;
            bool isVisible = this.IsVisible;

            if (!isVisible)
            {
                windowWidth = browser.WindowWidth;
                windowHeight = browser.WindowHeight;
                browser.SetWindowPosToZero();
            }
            else if (hasBeenShown)
            {
                // A control that was hidden is given back its last size, but only when its current size is zero.
                if (browser.WindowWidth == 0 && browser.WindowHeight == 0)
                {
                    browser.SetSize(windowWidth, windowHeight);
                }
            }

            hasBeenShown = true;

            browser.SetFocus(hasFocus);

            eventExecutor.Execute(isVisible ? JSEventNames.OnVisible : JSEventNames.OnHidden);
        }

        /// <summary>
        /// Skipped before configuration and once the browser is disposing or disposed, because
        /// OnIsVisibleChanged touches the browser and the executor.
        /// </summary>
        private void BrowserControl_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            if (config != null && !browser.IsDisposed && !browser.Disposing)
            {
                OnIsVisibleChanged();
            }
        }

        private BrowserTimer onAfterCreatedTimer;
        private BrowserTimer onLoadEndTimer;

		private void browser_AfterCreated(object sender, EventArgs e)
		{
			onAfterCreatedTimer.Stop();
		}

        public delegate void LoadEndedHandler(int status);
        public event LoadEndedHandler LoadEnded;

        /// <summary>
        /// Clears IsRefreshing and saves the browser's current size. It then runs the visibility
        /// handler, so the page gets OnVisible or OnHidden after every load.
        /// </summary>
        private void browser_LoadEnded(object sender, _DBrowserEvents_LoadEndedEvent e)
        {
            onLoadEndTimer.Stop();
            this.IsRefreshing = false;
            windowWidth = browser.WindowWidth;
            windowHeight = browser.WindowHeight;
            OnIsVisibleChanged();

            // HTTP-style error statuses of 400 and above, such as 404, are logged with the current
            // URL under the app's log stamp.
            if (e.status >= 400)
            {
                Array propertyData = new String[,] { { "ConnectionError", e.status.ToString() }, { "URL", this.currentURL } };
                AtlasLogger.LogUsage(config.AppLogStamp, ref propertyData);
            }

            if (LoadEnded != null)
            {
                LoadEnded(e.status);
            }
        }

        public event EventHandler LoadStarted;
        /// <summary>
        /// IsRefreshing stays true until LoadEnded. Default context-menu entries and print settings
        /// are reset, so a new page starts without the previous page's customisations.
        /// </summary>
        private void browser_LoadStarted(object sender, EventArgs e)
        {
            this.IsRefreshing = true;
            ResetPageState();
            if (LoadStarted != null)
            {
                LoadStarted(sender, e);
            }
        }

        private void ResetPageState()
        {
            ContextMenuHandler.ClearDefaultMenuEntries();
            PrintSettings.SetToDefaults();
        }

        public delegate void PopupCreatedHandler(BelreVo.Platform.Browser.Settings.BrowserConfiguration popupConfig, PopupFeatures popupFeatures);
        public event PopupCreatedHandler PopupCreated;

        /// <summary>
        /// When no one subscribes to PopupCreated, it opens a plain window with a new BrowserWindow
        /// loaded from the popup configuration and an empty state. The window disposes the browser
        /// when it closes, forwards moves, follows the page title and closes on Closing or Closed.
        /// </summary>
        private void OnPopupCreated( BelreVo.Platform.Browser.Settings.BrowserConfiguration popupConfig, PopupFeatures popupFeatures)
        {
            if (PopupCreated != null)
            {
                PopupCreated(popupConfig, popupFeatures);
            }
            else
            {
                var popup = new Window();
                var control = new BrowserWindow();
                popup.Content = control;

                popup.Closed += (sender, e) => control.DisposeBrowser();
                popup.LocationChanged += (sender, e) => control.OnScreenPositionChanging();

                var state = new CombinedBrowserStateDecorator(new Dictionary<string, object>());
                control.LoadSettings(popupConfig, state, new CustomConfiguration(), browserApp);

                control.Closed += (sender, e) => popup.Close();
                control.Closing += (sender, e) => popup.Close();
                control.TitleChanged += (title) => popup.Title = title;

                popup.Show();
                // SizeToContent is cleared only after Show, so the popup is sized once to its
                // content and can then be resized freely.
                popup.ClearValue(Window.SizeToContentProperty);
            }
        }
        

        public delegate void LoadFailedHandler(String address);
        public event LoadFailedHandler LoadFailed;
        private void browser_LoadFailed(object sender, _DBrowserEvents_LoadFailedEvent e)
        {
            if (LoadFailed != null)
            {
                LoadFailed(e.url);
            }
        }

        /// <summary>
        /// Cancels focus taken by the browser according to config: "*" blocks every source,
        /// "widget" blocks widget focus, and "navigation" blocks non-widget focus.
        /// </summary>
        private void browser_SetFocus(object sender, _DBrowserEvents_FocusSetEvent e)
        {
            if (config.DisallowedFocusSources.Contains("*"))
            {
                e.cancel = true;
            }
            else if (e.isWidget && config.DisallowedFocusSources.Contains("widget"))
            {
                e.cancel = true;
            }
            else if (!e.isWidget && config.DisallowedFocusSources.Contains("navigation"))
            {
                e.cancel = true;
            }
        }

        public delegate void TitleChangedHandler(String title);
        public event TitleChangedHandler TitleChanged;
        /// <summary>
        /// Title changes reach subscribers only when the configuration says to use the browser's
        /// title.
        /// </summary>
        private void browser_TitleChanged(object sender, _DBrowserEvents_TitleChangedEvent e)
        {
            if (TitleChanged != null && config.UseBrowserTitle)
            {
                TitleChanged(e.title);
            }
        }

        public delegate void AddressChangedHandler(string address);
        public event AddressChangedHandler AddressChanged;

        private void browser_AddressChanged(object sender, _DBrowserEvents_AddressChangedEvent e)
        {
            currentURL = e.url;
            if (AddressChanged != null)
            {
                AddressChanged(e.url);
            }
        }

        /// <summary>
        /// Recomputes on every read, so it follows the current address and throws whenever
        /// GetSYVARELLink throws.
        /// </summary>
        public string SyvarelLink
        {
            get
            {
                _syvarelLink = GetSYVARELLink();
                return _syvarelLink;
            }
        }

        /// <summary>
        /// Builds a deep link from the current address by finding a known path segment and copying
        /// the segments after it into query parameters. The result starts with SyvaRelLinkName from
        /// the browser configuration. It returns an empty string when no known segment is present.
        /// new Uri throws when currentURL is not an absolute URI, which includes its initial empty
        /// value.
        /// </summary>
        public string GetSYVARELLink()
        {
            string _reportLink = "";
            string _identifierLink = "";
            string _navigationitemlink = "";
            string _page = "";

            Uri url = new Uri(this.currentURL);
            
            String[] urlSegments = url.Segments;
            int navigatorIndex = -1;
            int monitorIndex = -1;
            // The markers are tried in order, and the first one present wins. A match needs the
            // exact segment with its trailing slash, so an address ending in "/navigator" with
            // nothing after it matches no branch.
            if (urlSegments.Contains("navigator/"))
            {
                navigatorIndex = Array.IndexOf(urlSegments, "navigator/");
                // The length checks are measured from the marker's position. Using the example
                // above, the length is 5 and navigatorIndex is 1, so the
                // report is "rpt" (index 3) and the identifier is "ABC" (index 4).
                if (urlSegments.Length > navigatorIndex + 2)
                {
                    _reportLink = urlSegments[navigatorIndex + 2];
                    _reportLink = _reportLink.Trim('/');
                    _reportLink = "?_REPORT=" + _reportLink;
                    if (urlSegments.Length > navigatorIndex + 3)
                    {
                        // The identifier segment is used as it is, without Trim, so any trailing
                        // slash it carries stays in the link.
                        _identifierLink = urlSegments[navigatorIndex + 3];
                        _identifierLink = "&action=set_identifier&identifier=" + _identifierLink;
                    }
                }

                // For the example, the result is SyvaRelLinkName +
                // "?_REPORT=rpt&action=set_identifier&identifier=ABC".
                _syvarelLink = this.browserConfiguration.SyvaRelLinkName + _reportLink + _identifierLink;

                return _syvarelLink;
            }
            else if (urlSegments.Contains("esg-dashboard/"))
            {
                // Example: the segments "/", "esg-dashboard/", "company/", "overview/", "ABC" put
                // the marker at 1. The tab is "company" at index 2, the navigation item "overview"
                // at index 3 and the identifier "ABC" at index 4.
                navigatorIndex = Array.IndexOf(urlSegments, "esg-dashboard/");
                if (urlSegments.Length > navigatorIndex + 1)
                {
                    _reportLink = urlSegments[navigatorIndex + 1];
                    _reportLink = _reportLink.Trim('/');
                    _reportLink = "?_selectedTab=" + _reportLink;
                    // The check runs on the whole "?_selectedTab=..." string. Any tab name
                    // containing "company" gets the "co-" prefix, and any other tab gets "agg-".
                    if (_reportLink.Contains("company"))
                        _page = "co-";
                    else
                        _page = "agg-";

                 if (urlSegments.Length > navigatorIndex + 2)
                 {
                     _navigationitemlink = urlSegments[navigatorIndex + 2];
                     _navigationitemlink = _navigationitemlink.Trim('/');
                     _navigationitemlink = "&_selectedNavItem=" + _page + _navigationitemlink;
                 }
           
                 if (urlSegments.Length > navigatorIndex + 3)
                 {
                     _identifierLink = urlSegments[navigatorIndex + 3];
                     _identifierLink = "&action=set_identifier&identifier=" + _identifierLink;
                 }
               }

                // For the example, the result is SyvaRelLinkName +
                // "?_selectedTab=company&_selectedNavItem=co-overview&action=set_identifier&identifier=ABC".
                _syvarelLink = this.browserConfiguration.SyvaRelLinkName + _reportLink + _navigationitemlink+_identifierLink;

                return _syvarelLink;
            }

            else if (urlSegments.Contains("pmhub/"))
            {
                navigatorIndex = Array.IndexOf(urlSegments, "pmhub/");
                if (urlSegments.Length > navigatorIndex + 2)
                {
                    _reportLink = urlSegments[navigatorIndex + 2];
                    if (urlSegments.Contains("monitor/"))
                        monitorIndex= Array.IndexOf(urlSegments, "monitor/");
                    
                        // The first segment after the marker is replaced by this prefix. The path
                        // is built from the segments starting two after the marker and ending
                        // before "monitor/".
                        _reportLink = "?_document_path=";

                    // Example: the segments "/", "pmhub/", "a/", "b/", "c/", "monitor/" give
                    // "?_document_path=b/c" after trimming. With no "monitor/" segment,
                    // monitorIndex stays -1, the loop adds nothing and the result is just the
                    // prefix.
                    for (int i = navigatorIndex + 2; i < monitorIndex; i++)
                    {
                        _reportLink = _reportLink + urlSegments[i];
                    }
                    _reportLink = _reportLink.Trim('/');
                }
                
                _syvarelLink = this.browserConfiguration.SyvaRelLinkName + _reportLink ;

                return _syvarelLink;
            }
            else if (urlSegments.Contains("internal-research/"))
            {
                navigatorIndex = Array.IndexOf(urlSegments, "internal-research/");
                if (urlSegments.Length > navigatorIndex + 1)
                {
                    // The following segment is used untrimmed. Only when the marker is the last
                    // segment does the fixed "irn" report apply.
                    _reportLink = "?_report=" + urlSegments[navigatorIndex + 1];
                }
                else
                    _reportLink = "?_report=irn";

                _syvarelLink = this.browserConfiguration.SyvaRelLinkName + _reportLink;
                return _syvarelLink;
            }
            else
        
                return String.Empty;
        }

        /// <summary>
        /// ContextMenuCreated starts with an empty delegate, so this can raise it without a null
        /// check.
        /// </summary>
        private void OnContextMenuCreated(Menu menu)
        {
            ContextMenuCreated(menu);
        }

        public delegate void ContextMenuCreatedHandler(Menu menu);
        public event ContextMenuCreatedHandler ContextMenuCreated = delegate { };

        public event ToggleToolbarRequestedHandler ToggleToolbarRequested;
        public delegate void ToggleToolbarRequestedHandler();

        internal void OnToggleToolbarRequested()
        {
            if (ToggleToolbarRequested != null)
            {
                ToggleToolbarRequested();
            }
        }

        /// <summary>
        /// Popup windows call this on every location change. It does nothing before the browser
        /// exists.
        /// </summary>
        public void OnScreenPositionChanging()
        {
            if (browser != null)
            {
                browser.OnScreenPositionChanging();
            }
        }

        public delegate void ConsoleMessageReceivedHandler(int level, String message, String source, int line);
        public event ConsoleMessageReceivedHandler ConsoleMessageReceived;

        private void OnConsoleMessageReceived(int level, String message, String source, int line)
        {
            if (ConsoleMessageReceived != null)
            {
                ConsoleMessageReceived(level, message, source, line);
            }
        }

        /// <summary>
        /// A released JavaScript context means its properties and callbacks are no longer valid, so
        /// both stores are emptied. The promise registry is reset only in
        /// DoStartupFromConfiguration.
        /// </summary>
        private void browser_JSContextReleased(object sender, EventArgs eventArgs)
        {
            this.propertyManager.Clear();
            this.jsEventCallbackRegistry.Clear();
        }

        /// <summary>
        /// Synchronous read. The value from propertyManager is written back into the event for the
        /// page.
        /// </summary>
        private void browser_PropertyGet(object sender, _DBrowserEvents_PropertyGetEvent e)
        {
            e.propertyValue = propertyManager.Get(e.propertyName, e.namespaceName);
            LogProperty(e.propertyName, e.namespaceName);
        }

        private void browser_PropertySet(object sender, _DBrowserEvents_PropertySetEvent e)
        {
            propertyManager.Update(e.propertyName, e.namespaceName, e.propertyValue);
            LogProperty(e.propertyName, e.namespaceName);
        }

        /// <summary>
        /// Any exception from the property lookup sends the fixed message "Failed to get property"
        /// to the page's failure callback instead. The property is logged in both cases, and
        /// missing callbacks are skipped.
        /// </summary>
        private void browser_PropertyGetAsync(object sender, _DBrowserEvents_AsyncPropertyGetEvent e)
        {
            var fullName = e.namespaceName + "." + e.propertyName;
            try
            {
                var getPropertyResult = propertyManager.Get(e.propertyName, e.namespaceName);
                var successCallback = e.successCallback as IJavaScriptFunction;
                if (successCallback != null)
                {
                    object[] result = { getPropertyResult };
                    AsyncExecute(fullName, successCallback, result);
                }
            }
            catch (Exception)
            {
                var failCallback = e.failCallback as IJavaScriptFunction;
                if (failCallback != null)
                {
                    object[] result = { "Failed to get property" };
                    AsyncExecute(fullName, failCallback, result);
                }
            }
            LogProperty(e.propertyName, e.namespaceName);
        }

        /// <summary>
        /// Only COM failures from the callback are caught and logged with the callback's name. Any
        /// other exception propagates to the caller.
        /// </summary>
        private static void AsyncExecute(String name, IJavaScriptFunction jsFunction, object[] result)
        {
            try
            {
                jsFunction.AsyncExecute(result);
            }
            catch (COMException coEx)
            {
                Log.Error("Error executing name=" + name, coEx);
            }
        }
        
        /// <summary>
        /// The page receives an empty success call after the update. There is no failure callback,
        /// so an exception from Update propagates before the success callback and the log entry.
        /// </summary>
        private void browser_PropertySetAsync(object sender, _DBrowserEvents_AsyncPropertySetEvent e)
        {
            propertyManager.Update(e.propertyName, e.namespaceName, e.propertyValue);
            LogProperty(e.propertyName, e.namespaceName);

            var successCallback = e.successCallback as IJavaScriptFunction;
            if (successCallback != null)
            {
                var fullName = e.namespaceName + "." + e.propertyName;
                object[] result = {};
                AsyncExecute(fullName, successCallback, result);
            }
        }

        private void browser_EventGet(object sender, _DBrowserEvents_EventGetEvent e)
        {
            e.eventCallback = jsEventCallbackRegistry.Get(e.eventName, e.namespaceName);
            LogProperty(e.eventName, e.namespaceName);
        }

        private void browser_EventSet(object sender, _DBrowserEvents_EventSetEvent e)
        {
            // The callback is cast with as, so a non-function value is stored in the registry as
            // null.
            jsEventCallbackRegistry.Set(e.eventName, e.namespaceName, e.eventCallback as IJavaScriptFunction);
            LogProperty(e.eventName, e.namespaceName);
        }

        private void browser_FunctionCalled(Object sender, _DBrowserEvents_FunctionCalledEvent eventArgs)
        {
            LogProperty(eventArgs.functionName, eventArgs.namespaceName);
        }

        /// <summary>
        /// Runs on the UI thread through the Dispatcher.Invoke in AddBrowserHandlers. Errors from
        /// the registry are logged with the full function name and are not passed back.
        /// </summary>
        private void browser_PromiseFunctionCalled(object sender, _DBrowserEvents_PromiseFunctionCalledEvent eventArgs)
        {
            try
            {
                jsPromiseRegistry.OnPromiseFunctionCalled(
                    eventArgs.functionName,
                    eventArgs.namespaceName,
                    eventArgs.arguments,
                    eventArgs.success,
                    eventArgs.failure);
            }
            catch (Exception e)
            {
                Log.Error("Error executing JavaScript method " + eventArgs.namespaceName + "." + eventArgs.functionName, e);
            }

            LogProperty(eventArgs.functionName, eventArgs.namespaceName);
        }

        /// <summary>
        /// The host-settings dispatcher is created first, because both the event and the property
        /// registration steps call it.
        /// </summary>
        private void RegisterApi()
        {
            HostSettingsDispatcher = new HostSettingsDispatcher(HostApplicationSettings, propertyManager, jsEventCallbackRegistry);
            RegisterPromiseFunctions();
            RegisterPromiseEvents();
            RegisterPromiseProperties();

        }

        /// <summary>
        /// Every object in this list adds its own promise functions to the registry, in list order.
        /// Because the list holds the current instances, they must already be the LoadSettings
        /// versions and not the constructor's null objects.
        /// </summary>
        private void RegisterPromiseFunctions()
        {
            var functionNotaries = new List<FunctionNotary>
            {
                this.PrintSettings,
                this.jsState,
                this.jsCustomArguments,
                this.browserUtilityFunctions,
                this.browserActionsNotary,
                this.clipboardFunctions,
                this.debugFunctions,
                this.symbolFunctions,
                this.runAppFunctions,
                this.visibilityFunctions,
                this.workstationFunctions,
                this.notificationTriggerFunctions,
                this.PostMessageFunctions,
                this.ContextMenuHandler,
                this.ShortcutMenuFunctions,
                this.BroadcastMenuFunctions,
                this.BroadcastChannelsFunctions,
                this.ShareMenuFunctions
            };

            foreach (var notary in functionNotaries)
            {
                notary.RegisterPromiseFunctionsWithRegistry(this.jsPromiseRegistry);
            }
        }

        /// <summary>
        /// Most events are registered under the controller namespace that the executor and
        /// callbacks use. OnSetActivePortfolios uses the portfolio namespace that OnPortfoliosSet
        /// reads, OnMessage is public to match Action, and the script builder events have their own
        /// namespace.
        /// </summary>
        private void RegisterPromiseEvents()
        {
            HostSettingsDispatcher.RegisterPromiseEventsWithRegistry(this.jsPromiseRegistry);
            navigationPropertiesDispatcher.RegisterPromiseEventsWithRegistry(jsPromiseRegistry);

            jsPromiseRegistry.RegisterEvent(JSEventNames.OnArgsLoaded, JSNamespace.PromisesControllerEvents);
            jsPromiseRegistry.RegisterEvent(JSEventNames.OnSave, JSNamespace.PromisesControllerEvents);
            jsPromiseRegistry.RegisterEvent(JSEventNames.OnClosing, JSNamespace.PromisesControllerEvents);
            jsPromiseRegistry.RegisterEvent(JSEventNames.OnRefreshData, JSNamespace.PromisesControllerEvents);
            jsPromiseRegistry.RegisterEvent(JSEventNames.OnVisible, JSNamespace.PromisesControllerEvents);
            jsPromiseRegistry.RegisterEvent(JSEventNames.OnHidden, JSNamespace.PromisesControllerEvents);
            jsPromiseRegistry.RegisterEvent(JSEventNames.OnPrint, JSNamespace.PromisesControllerEvents);
            jsPromiseRegistry.RegisterEvent(JSEventNames.OnPrintMulti, JSNamespace.PromisesControllerEvents);
            jsPromiseRegistry.RegisterEvent(JSEventNames.OnDownload, JSNamespace.PromisesControllerEvents);
            jsPromiseRegistry.RegisterEvent(JSEventNames.OnDownloadMulti, JSNamespace.PromisesControllerEvents);
            jsPromiseRegistry.RegisterEvent(JSEventNames.OnDownloadMultiReports, JSNamespace.PromisesControllerEvents);
            jsPromiseRegistry.RegisterEvent(JSEventNames.OnSymbolsChanged, JSNamespace.PromisesControllerEvents);
            jsPromiseRegistry.RegisterEvent(JSEventNames.OnSetActivePortfolios, JSNamespace.PromisesPortfolioEvents);
            jsPromiseRegistry.RegisterEvent(JSEventNames.OnSetFocusOnIdentifierWidget, JSNamespace.PromisesControllerEvents);
            jsPromiseRegistry.RegisterEvent(JSEventNames.OnEditTab, JSNamespace.PromisesControllerEvents);
            jsPromiseRegistry.RegisterEvent(JSEventNames.OnAddSubTab, JSNamespace.PromisesControllerEvents);
            jsPromiseRegistry.RegisterEvent(JSEventNames.OnRestoreTab, JSNamespace.PromisesControllerEvents);
            jsPromiseRegistry.RegisterEvent(JSEventNames.OnFitToScreen, JSNamespace.PromisesControllerEvents);
            jsPromiseRegistry.RegisterEvent(JSEventNames.OnRTReconnect, JSNamespace.PromisesControllerEvents);
            jsPromiseRegistry.RegisterPublicEvent(JSEventNames.OnMessage, JSNamespace.PublicPromisesControllerEvents);
            jsPromiseRegistry.RegisterEvent(JSEventNames.OnScriptPDF, JSNamespace.PromisesControllerScriptBuilderEvents);
            jsPromiseRegistry.RegisterEvent(JSEventNames.OnScriptPrint, JSNamespace.PromisesControllerScriptBuilderEvents);
            jsPromiseRegistry.RegisterEvent(JSEventNames.OnScriptSpreadSheet, JSNamespace.PromisesControllerScriptBuilderEvents);
            jsPromiseRegistry.RegisterEvent(JSEventNames.OnScriptDocument, JSNamespace.PromisesControllerScriptBuilderEvents);
        }

        /// <summary>
        /// Navigation properties and application dirty state are dispatchers created in
        /// ReadyJSSettings before RegisterApi runs.
        /// </summary>
        private void RegisterPromiseProperties()
        {
            HostSettingsDispatcher.RegisterPromisePropertiesWithRegistry(jsPromiseRegistry);
            navigationPropertiesDispatcher.RegisterPromisePropertiesWithRegistry(jsPromiseRegistry);
            applicationStatesDispatcher.RegisterPromisePropertiesWithRegistry(jsPromiseRegistry);
        }

        /// <summary>
        /// Keyboard command handlers that forward to the matching public methods.
        /// </summary>
        private void OnShortcutReload(Object sender, ExecutedRoutedEventArgs e)
        {
            Reload();
        }

        private void OnShortcutForceReload(Object sender, ExecutedRoutedEventArgs e)
        {
            ForceReload();
        }

        private void OnShortcutStop(Object sender, ExecutedRoutedEventArgs e)
        {
            Stop();
        }

        /// <summary>
        /// The inspector command is available only when developer options are enabled in config.
        /// </summary>
        private void OnShortcutCanLaunchInspector(Object sender, CanExecuteRoutedEventArgs e)
        {
            e.CanExecute = config.EnableDevOptions;
        }

        private void OnShortcutLaunchInspector(Object sender, ExecutedRoutedEventArgs e)
        {
            LaunchInspector();
        }

        /// <summary>
        /// Public handlers that re-raise the window's closing and closed notifications with this
        /// control as sender.
        /// </summary>
        public void browseWindow_Closing(object sender, EventArgs e)
        {
            if (Closing != null)
                Closing(this, EventArgs.Empty);
        }

        public void browserWindow_Closed(object sender, EventArgs e)
        {
            if (Closed != null)
                Closed(this, EventArgs.Empty);
        }

        /// <summary>
        /// Dispose(true) disposes only the Windows Forms host. The browser control has its own path
        /// through DisposeBrowser.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (disposing && wfHost != null)
            {
                wfHost.Dispose();
            }
        }

        public void Dispose()
        {
            this.Dispose(true);
        }
    }
#pragma warning restore
}
