/*
 * Hosts a chart control and an embedded browser page and connects them through a promise-style
 * JavaScript registry. When the control loads, the chart is created first. Then the browser is
 * configured, the page functions are registered, and it opens a URL chosen from settings and the
 * launch mode. Calls from the page arrive as registered functions: push chart XML, run chart
 * commands, fetch references or the input string, open dialogs, or close. Replies look up a
 * registered event by name and fire it asynchronously with a result object carrying a "succeeded"
 * flag, while chart events push fresh XML back to the page. Unloading detaches the handlers and
 * disposes the browser.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using BelreVo.Interop.Browser;
using BelreVo.Interop.CoiDirector;
using BelreVo.Interop.CoiEvent;
using BelreVo.Interop.DataService;
using BelreVo.Platform.Browser;
using BelreVo.Platform.Browser.Settings;
using BelreVo.Platform.Dialogs;
using BelreVo.Utilities.Office;
using BelreVo.Utilities.Office.ReferenceManagerWrapper;
using BelreVo.Utilities.Office.ReferenceManagerWrapper.ViewModels;
using CancelEventHandler = System.EventHandler<System.ComponentModel.CancelEventArgs>;

namespace BelreVo.Fuel.Jag
{
    using BrowserWindow = BelreVo.Platform.Browser.BrowserWindow;

    public partial class JagMainWindow : UserControl, INotifyPropertyChanged
    {
        #region Variables

        /// <summary>
        /// Backing field for BrowserVisual; while loaded it holds the same browser control as
        /// _browser, and it is cleared on unload.
        /// </summary>
        private Visual _browserVisual;
        /// <summary>
        /// The chart implementation chosen in AddChartControl; every chart command, XML read or
        /// write and chart event below goes through it, so it must exist before the page calls in.
        /// </summary>
        private IFDSChartWrapper _chartControl;
        /// <summary>
        /// The hosted browser control, created in AddBrowserControl and disposed and cleared in the
        /// unload handler.
        /// </summary>
        private BrowserControl _browser;
        /// <summary>
        /// The inner window found by name inside _browser; it supplies the function and event
        /// registries, and while it is null SendResultToJs and ReturnResult return without
        /// replying.
        /// </summary>
        private BrowserWindow _browserWindow;
        /// <summary>
        /// Raised by InvokeClosing with Cancel set to true from CancelPressed and false from
        /// OkayPressed, so the host can tell which button closed the editor.
        /// </summary>
        public event CancelEventHandler Closing;
        /// <summary>
        /// Raised from SetTitle with the title text sent by the page.
        /// </summary>
        public event BrowserWindow.TitleChangedHandler TitleChanged;
        /// <summary>
        /// Reply channels to the page; SendResultToJs maps each member to the event name of the
        /// same text in JagEditorApiConstants, so a new member needs a constant, a RegisterEvent
        /// call and a switch case.
        /// </summary>
        private enum ReturnMethods
        {
            UpdateJagChartXml,
            ReturnFdsChartCommandResult,
            SendInputStringToJs,
            SendReferencesToJs,
            SendHtmlResultToJs
        };

        /// <summary>
        /// The JavaScript namespace for JAG Editor.
        /// </summary>
        private const string JagEditorApiNamespace = JagEditorApiConstants.Namespace;

        #endregion

        #region Instantiation

        public JagMainWindow()
        {
            // Construction failures are logged and swallowed, so the control can still exist
            // without its XAML parts.
            try
            {
                InitializeComponent();
                // Binding to itself lets the XAML read BrowserVisual, which raises PropertyChanged
                // when the browser is created or cleared.
                DataContext = this;
                Unloaded += JagMainWindowOnUnloaded;
            }
            catch (Exception ex)
            {
                OfficeLogger.Error(ex);
            }
        }

        public void InvokeClosing(bool cancel)
        {
            // Copying the delegate before the null check keeps a handler removed in between from
            // being invoked as null.
            var handler = Closing;
            if (handler != null) handler(this, new CancelEventArgs(cancel));
        }
      #endregion

        #region Properties

        /// <summary>
        /// Set by the host before loading; AddChartControl, AddBrowserControl, GetInputString and
        /// OkayPressed use it without a null check, while SetChartVisibility tolerates null.
        /// </summary>
        public JagArgs AppArgs { get; set; }
        /// <summary>
        /// Native window handle used as the owner and centring reference for dialogs opened by
        /// LaunchHtmlDialog.
        /// </summary>
        public IntPtr JagFormHandle { get; set; }

        public Visual BrowserVisual
        {
            get { return _browserVisual; }

            private set
            {
                // Because of the cast, only a BrowserControl or null may be assigned;
                // AddBrowserControl and the unload handler are the only callers that set it.
                _browserVisual = (BrowserControl)value;
                RaisePropertyChanged("BrowserVisual");
            }
        }

        public string ChartXml
        {
            // Reads the live XML from the chart on every call; nothing is cached here.
            get { return _chartControl.GetXml(); }
            set
            {
                try
                {
                    // Refresh runs after the XML is applied so the chart redraws. A bad XML string
                    // shows a message box instead of reaching the page, and XmlPushedFromJs sends
                    // no reply either way.
                    _chartControl.SetXml(value);
                    _chartControl.Refresh();
                }
                catch (Exception ex)
                {
                    MessageBox.Show("Error loading chart XML into FdsChart object:\n" + ex.Message);
                }
            }
        }
        #endregion

        /// <summary>
        /// Runs on Unloaded: detaches the browser and chart handlers and disposes the browser,
        /// logging any error instead of rethrowing.
        /// </summary>
        private void JagMainWindowOnUnloaded(object sender, RoutedEventArgs routedEventArgs)
        {
            try
            {
                // Detaching itself first makes the cleanup run only once, even if the control is
                // unloaded again.
                Unloaded -= JagMainWindowOnUnloaded;

                // The Browse handler is removed before the reference is dropped, since it was
                // attached to this same inner browser object in AddBrowserControl.
                if (_browserWindow != null)
                {
                    ((BelreVo.Interop.BrowserMp.Ax.AxBrowserMp)_browserWindow.browser).Browse -= BrowserAxHostOnBrowse;   // Deregister browse events

                    _browserWindow = null;    // Deref AxHost object, since this control contains a reference
                }
                if (_browser != null)
                {
                    _browser.Dispose();   // This will shutdown the CEF process.
                    _browser = null;
                }

                // Clearing the visual raises PropertyChanged so the bound container releases the
                // disposed browser.
                BrowserVisual = null;
                // Detaches the handler added in AddChartControl so chart events stop trying to
                // post XML to a page that is gone.
                _chartControl.ChartEvent -= ChartEventHandler;
            }
            catch (Exception exc)
            {
                OfficeLogger.Error(exc);
            }
        }

        /// <summary>
        /// Main entry point of this control.  Called once the user control is loaded.
        /// </summary>
        private void JavascriptActiveGraphMainWindow_Loaded(object sender, RoutedEventArgs e)
        {
            // The chart is created before the browser, so _chartControl is set by the time the
            // page loads and calls registered functions; a setting can skip either step.
            if (!JagSettings.DontCreateFdsChart) AddChartControl();
            if (!JagSettings.DontCreateBrowser) AddBrowserControl();
        }

        /// <summary>
        /// Creates and configures the browser, wires it to the page API and navigates; any failure
        /// is logged and leaves the loading screen in place.
        /// </summary>
        private void AddBrowserControl()
        {
            try
            {
                // The container stays hidden, with the loading screen showing, until
                // OnBrowserLoaded reports a nonzero status.
                BrowserContainer.Visibility = Visibility.Hidden;
                _browser = new BrowserControl();
                BrowserVisual = _browser;
                _browser.LoadEnded += OnBrowserLoaded;

                #region Init Browser

                // One dictionary feeds all three settings objects passed to LoadSettings; the
                // toolbar entry is an empty string unless the setting asks for the browser
                // toolbar.
                var config = new Dictionary<string, object>
                {
                    // Don't show the browser status bar
                    {"HIDE_STATUS_BAR", true},
                    // Show a basic toolbar with navigation controls if debugging, otherwise just title bar
                    {"TOOLBAR", JagSettings.ShowBrowserToolbar ? "browser" : ""},
                    // Set log stamp
                    {"APP_LOG_STAMP", "Jag"},
                    // Always show document title on browser window
                    {"USE_BROWSER_TITLE", true},
                    // Invoke OTP authentication
                    {"AUTHENTICATION_METHOD", "otp"},
                    {"SHARE_COMPONENT_ARGS_WITH_POPUPS", true},
                    {"MULTI_PROCESS_MODE", true}
                };

                _browser.LoadSettings(
                    new BrowserConfiguration(config),
                    new CombinedBrowserStateDecorator(config),
                    new CustomConfiguration(config));

                // The inner window is looked up by its XAML name; without it there is no registry,
                // so the method throws, the catch logs it, and the container stays hidden.
                _browserWindow = _browser.FindName("browserWindow") as BrowserWindow;
                if (_browserWindow == null)
                {
                    throw new InvalidOperationException("Cannot find browser window in browser control. It is possible that it has been removed or refactored");
                }

                // Registration happens before any navigation, so the page finds its functions and
                // events as soon as it starts calling them.
                RegisterJavaScriptMembers();
                ((BelreVo.Interop.BrowserMp.Ax.AxBrowserMp)_browserWindow.browser).Browse += BrowserAxHostOnBrowse;  // Register for Browse event to clean query string

                // The timing started here is completed in OnBrowserLoaded after the first
                // successful load.
                JagStartupTimer.Singleton.StartTiming("WebsiteLoad");
                string url = GetJagUrl();
                // The launch mode picks the page route: Insert opens the base URL, Edit appends
                // "#/editor/" and StylesetManager appends "#/stylesets". Any other mode navigates
                // nowhere and the loading screen stays; for example, a base of "X/" in Edit mode
                // becomes "X/#/editor/".
                switch(AppArgs.LaunchMode)
                {
                    case Operation.Insert:
                        this.NavToUrl(url);
                        break;
                    case Operation.Edit:
                        this.NavToUrl(url+"#/editor/");
                        break;
                    case Operation.StylesetManager:
                        this.NavToUrl(url+"#/stylesets");
                        break;
                }
                #endregion
            }
            catch (Exception ex)
            {
                OfficeLogger.Error(ex);
            }
        }

        /// <summary>
        /// Returns the base page URL, falling back to a second setting whenever the first choice
        /// fails.
        /// </summary>
        private string GetJagUrl()
        {
            try
            {
                // The homepage setting picks the base URL: Internal and External return fixed
                // addresses, and Lima asks the service broker.
                switch (JagSettings.HomepageConfig)
                {
                    case JagSettings.HomepageLogic.Lima:
                    {
                        var sb = new ServiceBrokerClass();
                        string limaResult = sb.Url("ActiveGraph");   // ServiceBrokerId=ActiveGraph
                        // An empty broker answer is turned into an exception so it takes the same
                        // fallback path as a broker failure.
                        if (string.IsNullOrEmpty(limaResult))
                            throw new ApplicationException("ServiceBroker did not return a result");
                        return limaResult;
                    }
                    case JagSettings.HomepageLogic.Internal:
                        return "https://charts-staging.example/";
                    case JagSettings.HomepageLogic.External:
                        return "https://charts.example/";
                    // An unknown setting value also lands in the catch below and falls back.
                    default:
                        throw new ArgumentOutOfRangeException();
                }
            }
            catch (Exception ex)
            {
                // Every failure above, including an unknown setting value, is logged and answered
                // by GetFallbackUrl.
                OfficeLogger.Error("Failed to obtain ActiveGraph Url via ServiceBroker", ex);
                return GetFallbackUrl();
            }
        }

        private string GetFallbackUrl()
        {
            // An unknown fallback value throws out of GetJagUrl into AddBrowserControl's catch,
            // which logs it without navigating.
            switch (JagSettings.HomepageDefault)
            {
                case JagSettings.HomepageFallback.Jag:
                    return "https://charts.example/";
                case JagSettings.HomepageFallback.Staging:
                    return "https://charts-staging.example/";
                default:
                    throw new ArgumentOutOfRangeException();
            }
        }

        private void NavToUrl(string url)
        {
            try
            {
                // The target is logged before the empty check, so an empty URL leaves both an info
                // line and a warning.
                OfficeLogger.Info("Navigating to " + url);
                if (string.IsNullOrEmpty(url))
                {
                    OfficeLogger.Warn("URL not specified in navigation request");
                    return;
                }
                // The two empty strings are passed unchanged as the remaining LoadUrl arguments.
                _browser.LoadUrl(url,"","");
            }
            catch (Exception ex)
            {
                OfficeLogger.Error(ex);
            }
        }

        private void BrowserAxHostOnBrowse(object sender, BelreVo.Interop.BrowserMp.Ax._DBrowserEvents_BrowseEvent browseEvent)
        {
            try
            {
                // Cancel "Top Navigate" only events to prevent accidental navigation to blank windows/pages.
                if (browseEvent.type == BelreVo.Interop.BrowserMp.BrowseType.BrowseTypeTopNavigate)
                {
                    browseEvent.cancel = true;
                }
            }
            catch (Exception ex)
            {
                OfficeLogger.Error(ex);
            }
        }

        /// <summary>
        /// Called by the browser when a load ends, with its status code.
        /// </summary>
        private void OnBrowserLoaded(int status)
        {
            // On a zero status the handler stays attached, so a later load with a nonzero status
            // can still reveal the page.
            if (status == 0) // 0 is considered an error.
            {
                OfficeLogger.Warn("Browser failed to load and return with a valid status code.");
                return;
            }

            try
            {
                BrowserContainer.Visibility = Visibility.Visible;
                // Detaching after the first good load keeps later loads inside the page from
                // repeating the reveal and the timing.
                _browser.LoadEnded -= OnBrowserLoaded;
                LoadingScreen.Visibility = Visibility.Collapsed;
                JagStartupTimer.Singleton.CompleteTiming();
            }
            catch (Exception ex)
            {
                OfficeLogger.Error(ex);
            }
        }

        /// <summary>
        /// Registers the functions and events exposed to JavaScript under the editor namespace.
        /// Registered functions are called asynchronously from the page; results are sent back through the registered events.
        /// </summary>
        private void RegisterJavaScriptMembers()
        {
            // Functions are page-to-host calls handled by the methods below; events are
            // host-to-page channels that SendResultToJs later looks up by the same name and
            // namespace.
            var jsPromiseRegistry = _browserWindow.jsPromiseRegistry;
            // XmlPushedFromJs, SetChartVisibility, SetTitle, OkayPressed and CancelPressed send no
            // reply event. RunFdsChartCommand answers on ReturnFdsChartCommandResult,
            // GetReferences and LaunchReferenceManager on SendReferencesToJs, GetInputString on
            // SendInputStringToJs, and LaunchHtmlDialog on SendHtmlResultToJs.
            jsPromiseRegistry.RegisterFunction("XmlPushedFromJs", JagEditorApiNamespace, XmlPushedFromJs);
            jsPromiseRegistry.RegisterFunction("RunFdsChartCommand", JagEditorApiNamespace, RunFdsChartCommand);
            jsPromiseRegistry.RegisterEvent("SendChartInfoToJs", JagEditorApiNamespace);
            jsPromiseRegistry.RegisterEvent("ReturnFdsChartCommandResult", JagEditorApiNamespace);
            jsPromiseRegistry.RegisterEvent("UpdateJagChartXml", JagEditorApiNamespace);
            jsPromiseRegistry.RegisterFunction("SetChartVisibility", JagEditorApiNamespace, SetChartVisibility);
            jsPromiseRegistry.RegisterFunction("SetTitle", JagEditorApiNamespace, SetTitle);
            jsPromiseRegistry.RegisterFunction("LaunchReferenceManager", JagEditorApiNamespace, LaunchReferenceManager);
            jsPromiseRegistry.RegisterFunction("GetReferences", JagEditorApiNamespace, GetReferences);
            jsPromiseRegistry.RegisterEvent("SendReferencesToJs", JagEditorApiNamespace);
            jsPromiseRegistry.RegisterFunction("GetInputString", JagEditorApiNamespace, GetInputString);
            jsPromiseRegistry.RegisterFunction("OkayPressed", JagEditorApiNamespace, OkayPressed);
            jsPromiseRegistry.RegisterFunction("CancelPressed", JagEditorApiNamespace, CancelPressed);
            jsPromiseRegistry.RegisterEvent("SendInputStringToJs", JagEditorApiNamespace);
            jsPromiseRegistry.RegisterFunction("LaunchHtmlDialog", JagEditorApiNamespace, LaunchHtmlDialog);
            jsPromiseRegistry.RegisterEvent("SendHtmlResultToJs", JagEditorApiNamespace);
        }


        private void AddChartControl()
        {
            try
            {
                // When the input string contains "USE_UNICODE_CHART=TRUE" the AGChartUnicode type
                // is used; otherwise, including when the input string is null, AGChart is used.
                if(AppArgs.InputString != null && AppArgs.InputString.Contains("USE_UNICODE_CHART=TRUE"))
                {
                    _chartControl = new AGChartUnicode();
                }
                else
                {
                    _chartControl = new AGChart();
                }
                // Attached here and detached in JagMainWindowOnUnloaded.
                _chartControl.ChartEvent += ChartEventHandler;
                // The chart is placed in the ChartHost element, whose height and visibility
                // SetChartVisibility changes later.
                _chartControl.SetChartToHost(ChartHost);
            }
            catch (Exception ex)
            {
                OfficeLogger.Error(ex);
            }
        }

        #region Function Registration & Javascript Methods

        /// <summary>
        /// Sends response to JS. To be used as a callback for RPC methods.
        /// </summary>
        /// <param name="returnMethod"></param>
        /// <param name="returnObject"></param>
        /// <param name="succeeded"></param>
        /// <param name="errorMessage"></param>
        private void SendResultToJs(ReturnMethods returnMethod, JavaScriptObject returnObject = null, bool succeeded = true, string errorMessage = "")
        {
            try
            {
                // Without the inner window there is no event registry, so replies are dropped
                // silently.
                if (_browserWindow == null)
                    return;
                string methodToString = null;

                switch (returnMethod)
                {
                    case ReturnMethods.UpdateJagChartXml:
                        methodToString = JagEditorApiConstants.UpdateJagChartXml;
                        break;
                    case ReturnMethods.ReturnFdsChartCommandResult:
                        methodToString = JagEditorApiConstants.ReturnFdsChartCommandResult;
                        break;
                    case ReturnMethods.SendInputStringToJs:
                        methodToString = JagEditorApiConstants.SendInputStringToJs;
                        break;
                    case ReturnMethods.SendReferencesToJs:
                        methodToString = JagEditorApiConstants.SendReferencesToJs;
                        break;
                    case ReturnMethods.SendHtmlResultToJs:
                        methodToString = JagEditorApiConstants.SendHtmlResultToJs;
                        break;
                }

                // A name that is not found means the event was never registered in
                // RegisterJavaScriptMembers; the exception is logged and the page gets no reply.
                var method = _browserWindow.jsEventCallbackRegistry.Get(methodToString, JagEditorApiNamespace);
                if (method == null)
                    throw new ApplicationException("Return method not found: " + methodToString);

                // Callers may pass null to send only the status flag in an otherwise empty object.
                if (returnObject == null)
                {
                    returnObject = new JavaScriptObjectClass();
                }
                // The flag is written on every reply and errorMessage only on failures; for
                // example, SendErrorToJs("x", ex, m) sends succeeded false with errorMessage "x".
                returnObject.SetValue("succeeded", succeeded);
                if (!succeeded)
                {
                    returnObject.SetValue("errorMessage", errorMessage);
                }

                // The object is passed as the single argument of the page event, and the call does
                // not wait for the page.
                method.AsyncExecute(new object[] { returnObject });

            }
            catch (Exception ex)
            {
                OfficeLogger.Error("Error executing SendResultToJs", ex);
            }

        }

        /// <summary>
        /// Sends an error message to JS. To be used as a callback for RPC calls.
        /// </summary>
        /// <param name="errorMessage"></param>
        /// <param name="ex"></param>
        /// <param name="returnMethod"></param>
        private void SendErrorToJs(string errorMessage, Exception ex, ReturnMethods returnMethod)
        {
            // The exception goes only to the log; the page gets just the message text.
            OfficeLogger.Error(errorMessage, ex);
            // A fresh empty object is passed, so the failure reply carries only succeeded and
            // errorMessage.
            SendResultToJs(returnMethod, new JavaScriptObjectClass(), false, errorMessage);
        }

        /// <summary>
        /// Sends the output xml from FDS chart to JS.
        /// </summary>
        /// <param name="chartXml"></param>
        private void SendChartXmlToJs(string chartXml)
        {
            JavaScriptObject javaScriptObject = new JavaScriptObjectClass();
            // The page receives the XML under "chartXml" on the UpdateJagChartXml event.
            javaScriptObject.SetValue("chartXml", chartXml);
            this.SendResultToJs(ReturnMethods.UpdateJagChartXml, javaScriptObject);
        }

        private void ChartEventHandler(object sender, ChartObjectEventArgs e)
        {
            try
            {
                // if the AnnotationTextChanged event originated from the common editors handler, we do not want to send the chart xml to js, since the common editors
                // handler will already send the xml.  However, the AnnotationTextChanged event happens to be fired when history arrow key settings are changed.  We still want to
                // send the XML to JS for this particular scenario, since it does not originate from the editors handler.
                if (e.EventName == "FormatterClosed" || e.EventName == "AnnotationTextChanged")
                {
                    // Only these two event names trigger a push, and every other chart event is
                    // ignored here; the XML sent is read fresh from the chart at that moment.
                    this.SendChartXmlToJs(_chartControl.GetXml());
                }
            }
            catch (Exception ex)
            {
                // Failures are reported on the same UpdateJagChartXml event, with succeeded set to
                // false.
                this.SendErrorToJs("Error executing ChartEventHandler", ex, ReturnMethods.UpdateJagChartXml);
            }
        }

        /// <summary>
        /// Gets the chart XML from browser and loads it into FdsChart.
        /// </summary>
        /// <param name="arguments"></param>
        /// <param name="result"></param>
        public void XmlPushedFromJs(Array arguments, ref object result)
        {
            // Empty or malformed calls return silently with no reply; the page wraps its
            // arguments, so the XML is the first element of the array held in arguments[0].
            if (arguments.Length < 1)
            {
                return;
            }
            var argumentsArray = arguments.GetValue(0) as object[];
            if (argumentsArray == null || argumentsArray.Length < 1)
            {
                return;
            }

            // ToString converts any non-string first element to text before it is loaded into the
            // chart.
            string chartXml = argumentsArray[0].ToString();
            this.ChartXml = chartXml; // This will load the chart xml into the chart.
        }



        /// <summary>
        /// Command names matched by PerformCommand; the page must send each exactly as written,
        /// including the differing case styles.
        /// </summary>
        private static class ChartCommands
        {
            public const string DeleteSeries = "DELETE_SERIES";
            public const string ObjectAction = "ObjectAction";
            public const string ClearAll = "ClearAll";
        }

        /// <summary>
        /// Input layout from the page: element 0 of the wrapped array is the operation hash, 1 is
        /// the command name, 2 is an optional refresh flag, and later elements are
        /// command-specific. The ref parameter is not used; results go back through ReturnResult.
        /// </summary>
        private void RunFdsChartCommand(Array input, ref object unused)
        {
            string hash = null;
            try
            {
                // The hash is read before the command so the catch can still echo it; a missing or
                // non-string element throws and lands in the catch.
                var inputArray = input.GetValue(0) as object[];
                hash = (string)inputArray[0];
                var chartCommand = (string)inputArray[1];
                string chartOutput = "";

                if (string.IsNullOrEmpty(chartCommand))
                {
                    throw new ApplicationException("No command argument");
                }

                // A missing hash is only warned about; the command still runs and the reply
                // carries the hash as received.
                if (string.IsNullOrEmpty(hash))
                {
                    OfficeLogger.Warn("Could not obtain operation ID (hash key) in request to run FDSChart command " + chartCommand);
                }

                // Success replies carry the command output; on failure the catch builds a message
                // with the hash or "*unknown*" and sends it through ReturnResult with success set
                // to false.
                bool success = this.PerformCommand(chartCommand, inputArray, out chartOutput);
                this.ReturnResult(hash, success, chartOutput);
            }
            catch (Exception ex)
            {
                string message = string.Format("Error executing chart command (hash:{0}). ", hash ?? "*unknown*") + ex.Message;
                OfficeLogger.Error(message);
                this.ReturnResult(hash ?? "", false, message);
            }
        }

        /// <summary>
        /// Runs one named command on the chart, putting any text the chart returns into
        /// returnValue; it either returns true or throws.
        /// </summary>
        private bool PerformCommand(string command, object[] arguments, out string returnValue)
        {
            // This flag is never set to false; failures are signalled only by exceptions, which
            // RunFdsChartCommand catches.
            bool succeeded = true;
            returnValue = "";
            switch (command)
            {
                case ChartCommands.DeleteSeries:
                    // DeleteSeries reads the series key from element 3, after hash, command and
                    // refresh flag; for example, [hash, "DELETE_SERIES", true, "s1"] deletes "s1"
                    // and then refreshes.
                    string hashKey = (string)arguments[3];
                    OfficeLogger.Info("Deleting series " + hashKey);
                    this._chartControl.DeleteSeries(hashKey);
                    break;
                case ChartCommands.ObjectAction:
                    // ObjectAction requires exactly seven elements and passes the whole array,
                    // hash and command included, to the chart; a null result becomes an empty
                    // string so the reply always holds text.
                    if (arguments.Length != 7)
                    {
                        throw new ApplicationException("Expected 7 arguments for Chart Object Action.  Found " + arguments.Length.ToString());
                    }
                    returnValue = this._chartControl.ExecuteAction(arguments);
                    if (returnValue == null)
                    {
                        returnValue = string.Empty;
                    }
                    break;
                case ChartCommands.ClearAll:
                    this._chartControl.ClearAll();
                    break;
                default:
                    throw new ApplicationException("Unrecognized command: " + command);
            }

            // The refresh runs only when a third element exists and is true; that element is cast
            // directly, so it must be a bool.
            if (arguments.Length > 2 && (bool)arguments[2])
            {
                this._chartControl.Refresh();
            }
            return succeeded;
        }

        /// <summary>
        /// Return results back to JS after executing a JS command.
        /// </summary>
        /// <param name="hash"></param>
        /// <param name="operationSucceeded"></param>
        /// <param name="details"></param>
        private void ReturnResult(string hash, bool operationSucceeded, string details = "")
        {
            try
            {
                // Without the inner window there is no event to answer on, so the result is
                // dropped.
                if (this._browserWindow == null)
                    return;
                var chartResponse = new JavaScriptObjectClass();
                // A failure is turned into an exception so it shares the catch path: the details
                // go to the log, and the page gets the hash with a fixed "Error executing
                // ReturnResult" message.
                if (!operationSucceeded)
                {
                    throw new ApplicationException(details);
                }
                // hashKey lets the page match this reply to the call that started it, since all
                // command results share one event.
                chartResponse.SetValue("hashKey", hash);
                chartResponse.SetValue("chartOutput", details);
                chartResponse.SetValue("skipDecode", true);
                // This is key, we're setting this property to indicate that the object being returned should not be evaluated as JSON.
                // JSON conversion of objects with circular references are going to cause parsing errors, because our options are to:
                // a) Leave circular references i.e. parentNode.parent.parentNode
                // b) Strip circular references i.e. parentNode.parent.parentNode = null;
                // c) Discard circular parent members i.e. Parentnode -> Node -> Parentnode: remove node and parent three levels below

                // A, is the viable options if we need to interface with parent nodes or if we need to move items between nodes.
                // Right now we can get away with option B, because parent members are not used on the Web UI other than for ident purposes,
                // so we can strip them to avoid recursion.
                // Option C would require some kind of logic that knows when to stop iterating over properties tree looking for parent properties to remove, which
                // is problematic because the data tree from the cells collection object is could be iteratively very deep, and we want to avoid implementing any kind
                // cycle detection strategy.  A depth iteration limiter might help here i.e. if it is more than 4 levels deep, discard all its contents, etc.
                // so skip 'stringify and parse operation' on JS.

                SendResultToJs(ReturnMethods.ReturnFdsChartCommandResult, chartResponse);
            }
            catch (Exception ex)
            {
                string msg = "Error executing ReturnResult";
                OfficeLogger.Error(msg, ex);
                JavaScriptObject errorResponse = new JavaScriptObjectClass();
                // The hash is echoed on failure too, so the page can still settle the matching
                // call.
                errorResponse.SetValue("hashKey", hash);
                this.SendResultToJs(ReturnMethods.ReturnFdsChartCommandResult, errorResponse, false, msg);
            }
        }

        /// <summary>
        /// Toggles window/chart visibility.
        /// </summary>
        /// <param name="arguments"></param>
        public void SetChartVisibility(Array arguments)
        {
            try
            {
                // Arguments arrive unwrapped here: element 0 is the visibility text and the
                // optional element 1 is the height. Parse failures are logged and leave the chart
                // unchanged.
                if (arguments.Length < 1)
                {
                    throw new ArgumentException("No visibility argument found");
                }
                // arguments[0] is 'visible'
                var visibilityString = arguments.GetValue(0).ToString();
                bool visible = false;
                // bool.TryParse accepts "true" or "false" in any letter case and rejects values
                // such as "1" or "yes".
                if (!bool.TryParse(visibilityString, out visible))
                {
                    throw new ArgumentException("Failed to parse visibility argument: " + visibilityString);
                }

                int overrideHeightInPixels;
                // The default height is 375 pixels in StylesetManager mode and 275 otherwise; for
                // example, ["true"] in Insert mode shows the chart at 275, while ["false", "400"]
                // sets 400 and collapses it.
                if (AppArgs != null && AppArgs.LaunchMode == Operation.StylesetManager)
                {
                    overrideHeightInPixels = 375;
                }
                else
                {
                    overrideHeightInPixels = 275;
                }
                if (arguments.Length >= 2)
                {
                    // arguments[1] is 'overrideHeightInPixels'
                    var heightString = arguments.GetValue(1).ToString();
                    if (!int.TryParse(heightString, out overrideHeightInPixels))
                    {
                        throw new ArgumentException("Failed to parse height argument: " + heightString);
                    }
                }
                // The height is applied even when the chart is being hidden.
                this.ChartHost.Height = overrideHeightInPixels;
                ChartHost.Visibility = visible ? Visibility.Visible : Visibility.Collapsed;
            }
            catch (Exception ex)
            {
                OfficeLogger.Error(ex);
            }
        }

        public void SetTitle(Array arguments)
        {
            try
            {
                if (arguments.Length < 1)
                {
                    throw new ArgumentException("No title argument found");
                }

                // The title is passed to TitleChanged subscribers; with none attached it is
                // dropped.
                string title = arguments.GetValue(0).ToString();
                var handler = this.TitleChanged;
                if (handler != null)
                {
                    handler(title);
                }
            }
            catch (Exception ex)
            {
                OfficeLogger.Error(ex);
            }
        }

        public void OkayPressed(Array arguments)
        {
            // The first argument becomes the output string, and a non-string value stores null;
            // Closing then fires with Cancel set to false.
            if (arguments != null && arguments.Length > 0)
            {
                AppArgs.OutputString = arguments.GetValue(0) as string;
            }
            InvokeClosing(false);
        }

        public void CancelPressed(Array arguments)
        {
            // Arguments are ignored; the host receives Cancel set to true, and
            // AppArgs.OutputString is left as it was.
            InvokeClosing(true);
        }

        public void LaunchReferenceManager(Array arguments)
        {
            // Unlike SetTitle, the page wraps its arguments here, so the preselect text is element
            // 0 of the array in arguments[0].
            string preselectString = null;
            if (arguments != null && arguments.Length > 0)
            {
                var argsArray = arguments.GetValue(0) as object[]; // arguments.Length should be 1 coming from JS
                if (argsArray != null && argsArray.Length > 0 && argsArray[0] != null)
                {
                    preselectString = argsArray[0].ToString();
                }
            }

            var coiEvent = new CoiEventImplClass() as ICoiEvent;
            // The director is created from its ProgID on each call; if either cast yields null,
            // the method does nothing and sends no reply.
            var coiDirectorBatcher = Activator.CreateInstance(Type.GetTypeFromProgID("BelreVo.CoiDirector")) as ICoiDirectorBatcher;
            if (coiEvent != null && coiDirectorBatcher != null)
            {
                coiEvent.ActionID = "Widgets.ReferenceManager";
                if (!string.IsNullOrEmpty(preselectString))
                    coiEvent.SetProperty("PRESELECT", preselectString);
                // After the event is submitted, the reference list is pushed to the page at once
                // with the flag set, in the wrapped shape GetReferences expects.
                coiDirectorBatcher.SubmitEvent(coiEvent);
                this.GetReferences(new object[] { new object[] { true } });
            }
        }

        private string GetOfficeAppInputString()
        {
            // Starts as UNKNOWN and stays so when any step throws or the host name matches none of
            // the three names below.
            var inputString = "OFFICE_APP=UNKNOWN";
            try
            {
                var cd = Activator.CreateInstance(Type.GetTypeFromProgID("BelreVo.CoiDirector")) as ICoiDirectorInternal;
                var app = ((ICoiContext)cd.Context).Application;
                // The host application's name is compared exactly, so any other spelling keeps the
                // UNKNOWN value.
                var appName = ((ICoiContext)cd.Context).AppName;
                if(appName == "Microsoft Excel")
                {
                    inputString = "OFFICE_APP=EXCEL";
                }
                else if(appName == "Microsoft PowerPoint")
                {
                    inputString = "OFFICE_APP=PPT";
                }
                else if(appName == "Microsoft Word")
                {
                    inputString = "OFFICE_APP=WORD";
                }
            }
            catch (Exception ex)
            {
                OfficeLogger.Error(ex);
            }
            return inputString;
        }

        public void GetInputString(Array array)
        {
            // With no input string, only StylesetManager mode continues, filling in the host
            // application tag; other modes return with no reply, and without the inner window the
            // reply is later dropped by SendResultToJs.
            if (_browserWindow == null || string.IsNullOrEmpty(AppArgs.InputString))
            {
                if(AppArgs.LaunchMode == Operation.StylesetManager)
                {
                    // This route doesn't provide an InputString, but AG needs to know if it is running in Excel, PowerPoint, or Word
                    AppArgs.InputString = GetOfficeAppInputString();
                }
                else
                {
                    return;
                }
            }
            try
            {
                JavaScriptObject responseObject = new JavaScriptObjectClass();
                responseObject.SetValue("inputString", this.AppArgs.InputString);
                // skipDecode is set as in ReturnResult, so the page takes the object as it is
                // instead of parsing it.
                responseObject.SetValue("skipDecode", true);
                this.SendResultToJs(ReturnMethods.SendInputStringToJs, responseObject);
            }
            catch (Exception ex)
            {
                this.SendErrorToJs("Error executing GetInputString", ex, ReturnMethods.SendInputStringToJs);
            }
        }

        public void GetReferences(Array input)
        {
            try
            {
                // Element 0 of input is a wrapped array whose first element is a bool; when the
                // wrapper is missing, the flag is false.
                var argArray = input.GetValue(0) as object[];
                var truncateErrors = (argArray != null && (bool)argArray[0]);

                // The first fetch supplies the names and values sent; the second is fetched only
                // when the flag is true and is used just to resolve values starting with "=".
                var refsObservableCollection = ReferenceManager.GetSingleton().GetLatestReferences(false, false);
                List<ReferenceViewModel> refsList = null;
                if (truncateErrors)
                {
                    refsList = ReferenceManager.GetSingleton().GetLatestReferences(false, true).ToList();
                }

                // The output keeps the order of the first fetch, and each entry has name and
                // value. Entries whose value starts with "=" also get resolvedValue from the
                // second list, matched by name; for example, reference "r" with value "=A1" takes
                // its resolvedValue from the entry named "r".
                var refListToJsObj = new object[refsObservableCollection.Count];
                for (int i = 0; i < refsObservableCollection.Count; i++)
                {
                    var ref1 = new JavaScriptObjectClass();
                    ref1.SetValue("name", refsObservableCollection[i].Name);
                    ref1.SetValue("value", refsObservableCollection[i].Value);

                    // Use of references to store spreadsheet formulas is an edge use case, and unfortunately for performance reasons this must be taken into account.
                    if (refsList != null && refsObservableCollection[i].Value.StartsWith("="))
                    {
                        var resolvedReference = refsList.Find((reference) => reference.Name.Equals(refsObservableCollection[i].Name));
                        ref1.SetValue("resolvedValue", resolvedReference.Value);
                    }

                    refListToJsObj[i] = ref1;
                }

                var refContainer = new JavaScriptObjectClass();
                // The page receives the array under "references", plus succeeded set to true, on
                // SendReferencesToJs.
                refContainer.SetValue("references", refListToJsObj);
                this.SendResultToJs(ReturnMethods.SendReferencesToJs, refContainer);
            }
            catch (Exception ex)
            {
                this.SendErrorToJs("Error executing GetReferences", ex, ReturnMethods.SendReferencesToJs);
            }
        }

        public void LaunchHtmlDialog(Array input)
        {
            try
            {
                // Input layout: element 0 is a wrapped array of service, page URL, argument list
                // and an optional "height|width" size string. With fewer than three elements
                // everything stays unset, which then fails the URL check.
                if (input == null || input.Length <= 0)
                {
                    throw new Exception("Invalid inputs in the LaunchHtmlDialog method");
                }

                string service = null;
                string htmlPageUrl = null;
                string[] htmlPageArguments = null;
                int windowHeight = -1;
                int windowWidth = -1;

                var argArray = input.GetValue(0) as object[];
                if (argArray != null && argArray.Length >= 3)
                {
                    if (argArray[0] != null)
                        service = argArray[0].ToString();

                    if (argArray[1] != null)
                        htmlPageUrl = argArray[1].ToString();

                    if (argArray[2] != null)
                    {
                        var obj = argArray[2] as object[];
                        if (obj != null)
                        {
                            if (obj.Length > 0)
                            {
                                var arguments = new List<string>();
                                for (int i = 0; i < obj.Length; i++)
                                {
                                    arguments.Add(obj[i].ToString());
                                }
                                htmlPageArguments = arguments.ToArray();
                            }
                        }
                    }

                    if (argArray.Length >= 4 && argArray[3] != null)
                    {
                        // The size string puts height first: "300|500" gives height 300 and width
                        // 500. A part that fails to parse becomes 0 and is skipped by the checks
                        // below, so the dialog keeps its own size.
                        var size = argArray[3].ToString().Split('|');
                        if (size != null)
                        {
                            if (size.Length > 0 && size[0] != null)
                            {
                                int.TryParse(size[0], out windowHeight);
                            }

                            if (size.Length > 1 && size[1] != null)
                            {
                                int.TryParse(size[1], out windowWidth);
                            }
                        }
                    }
                }

                // Only the URL is required; service, arguments and size are applied only when
                // present.
                if (htmlPageUrl == null)
                {
                    throw new ApplicationException("Invalid URL provided for HTML Dialog.");
                }

                var returnObject = new JavaScriptObjectClass();
                // CREATE DIALOG.
                using (var dialog = new HtmlDialog())
                {
                    // Load the app.exe dialog with the parameters passed by JS. Launch the dialog base off of the args passed in by javascript
                    dialog.Url = htmlPageUrl;

                    if (htmlPageArguments != null && htmlPageArguments.Length > 0)
                    {
                        dialog.Arguments = htmlPageArguments;
                    }

                    if (!string.IsNullOrEmpty(service))
                    {
                        dialog.Service = service;
                    }

                    // Assign the owner of this dialog
                    dialog.Owner = this.JagFormHandle;

                    if (windowHeight > 0)
                    {
                        dialog.InitialHeight = windowHeight;
                    }

                    if (windowWidth > 0)
                    {
                        dialog.InitialWidth = windowWidth;
                    }

                    // Centring uses the dialog's size after any override, relative to the host
                    // window; a null result keeps the dialog's default position.
                    var coordinates = JagUtilities.GetCenterWindowCoordinates((float)dialog.InitialWidth, (float)dialog.InitialHeight, this.JagFormHandle);
                    if (coordinates != null)
                    {
                        dialog.InitialLeft = coordinates.Left;
                        dialog.InitialTop = coordinates.Top;
                    }

                    // ShowModal blocks until the dialog closes, so the results are read after it
                    // returns and before the dialog is disposed.
                    dialog.ShowModal(this);
                    returnObject.SetValue("dialogResult", dialog.DialogResult);
                    returnObject.SetValue("dialogResults", dialog.DialogResults);
                }

                // The reply is sent only after the dialog closes; on any failure the page gets the
                // error on the same event.
                this.SendResultToJs(ReturnMethods.SendHtmlResultToJs, returnObject);
            }
            catch (Exception ex)
            {
                this.SendErrorToJs("Error executing LaunchHtmlDialog", ex, ReturnMethods.SendHtmlResultToJs);
            }
        }

        #endregion

        #region INotifyPropertyChanged Members

        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// Called from the BrowserVisual setter so the XAML binding picks up the new or cleared
        /// browser visual.
        /// </summary>
        public void RaisePropertyChanged(string propName)
        {
            var args = new PropertyChangedEventArgs(propName);
            PropertyChangedEventHandler handler = this.PropertyChanged;
            if (handler != null)
                handler(this, args);
        }
        #endregion

        /// <summary>
        /// Names shared with the page: Namespace scopes every registration and event lookup, and
        /// the event names here must equal those passed to RegisterEvent, since SendResultToJs
        /// finds events by these strings.
        /// </summary>
        internal static class JagEditorApiConstants
        {
            /// <summary>
            /// The JavaScript namespace for JAG Editor.
            /// </summary>
            public const string Namespace = "FDS.jag.editor";
            public const string XmlPushedFromJs = "XmlPushedFromJs";
            public const string RunFdsChartCommand = "RunFdsChartCommand";
            public const string ReturnFdsChartCommandResult = "ReturnFdsChartCommandResult";
            public const string UpdateJagChartXml = "UpdateJagChartXml";
            public const string SetChartVisibility = "SetChartVisibility";
            public const string SetTitle = "SetTitle";
            public const string LaunchReferenceManager = "LaunchReferenceManager";
            public const string GetReferences = "GetReferences";
            public const string SendChartInfoToJs = "SendChartInfoToJs";
            public const string SendReferencesToJs = "SendReferencesToJs";
            public const string GetInputString = "GetInputString";
            public const string SendInputStringToJs = "SendInputStringToJs";
            public const string OkayPressed = "OkayPressed";
            public const string CancelPressed = "CancelPressed";
            public const string LaunchHtmlDialog = "LaunchHtmlDialog";
            public const string SendHtmlResultToJs = "SendHtmlResultToJs";
        }
    }
}
