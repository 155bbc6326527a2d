/*
 * Hosts a web page inside a dialog and exposes a script API through which that page drives the
 * dialog. The constructor builds the browser window and the property and callback wrappers. Load()
 * then applies settings, registers the script functions and properties, and loads either an HTML
 * string or a URL. Script calls come back through the OnJS* handlers, which update bindable
 * properties or raise events for the view to act on (show, hide, resize, move, theme, close). Load
 * results pass through _browserWindow_LoadEnded, which swaps in an error page on failure and
 * signals readiness otherwise. A 10-second timer forces the dialog visible if the page never calls
 * show.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Media;
using BelreVo.Interop.Browser;
using BelreVo.Platform.Browser;
using BelreVo.Platform.Browser.JavascriptRegistration;
using BelreVo.Platform.Browser.Settings;
using BelreVo.Platform.Dialogs.JavaScriptUtilities;
using BelreVo.Platform.Presentation.Theming;
using BelreVo.Utilities.Atlas;
using GalaSoft.MvvmLight;
using System.Timers;
using System.Windows.Interop;
using BelreVo.Platform.Dialogs.BrowserSettingsUtilities;
using Newtonsoft.Json.Linq;


namespace BelreVo.Platform.Dialogs
{
    /// <summary>
    /// View model for the dialog view. Instances own a browser window and release it in Dispose,
    /// which also stops the show timer and unhooks the title handler.
    /// </summary>
    internal sealed class BrowserControlViewModel : GalaSoft.MvvmLight.ViewModelBase, IDisposable
    {
        /// <summary>
        /// Created once in the constructor and exposed as BrowserVisual; every wrapper and script
        /// registration below is bound to this instance.
        /// </summary>
        private readonly BelreVo.Platform.Browser.BrowserWindow _browserWindow;
        private readonly DefaultErrorPage _errorPageTemplate;
        /// <summary>
        /// Armed when Load registers the script API and disarmed by FireShowRequested. If show has
        /// not been requested within its 10000 ms interval, Elapsed shows the dialog anyway.
        /// </summary>
        private readonly Timer _showTimeoutTimer;

        /// <summary>
        /// Last non-zero load status; a zero status never overwrites it. The error page template
        /// and the script function getStatusCode both report this value.
        /// </summary>
        private int _currentStatusCode;
        private CustomizedJavascriptApisRegistryInterface _customizedJavascript;
        /// <summary>
        /// Set once the error page is queued, so the next successful load end counts as ready
        /// instead of sending the dialog to the error page again.
        /// </summary>
        private bool _errorPageLoaded;
        /// <summary>
        /// Set when the page came from an HTML string rather than a URL. In that case a load status
        /// of 0 counts as success.
        /// </summary>
        private bool _loadStringUsed;
        /// <summary>
        /// Holds the border thickness saved when Resizable becomes false, so it can be restored
        /// when resizing is turned back on.
        /// </summary>
        private Thickness _storedResizeBorderThickness;
        
        private string _url;
        private string _html;
        private string _jsonConfig;
        private int _status;
        private bool _isBrowserLoaded;
        private Visual _browserVisual;
        /// <summary>
        /// Passed to the page as the Arguments property when script properties are set. A null
        /// value is replaced by an empty array.
        /// </summary>
        private Array _arguments;
        private string _argument;
        private Thickness _resizeBorderThickness;
        private bool _resizable;
        private ThemeInfo _theme;
        private bool _isClosingAllowed;

        // dialog result set by call to close
        private string _dialogResult = "";
        /// <summary>
        /// Filled from the page's DialogResults property when the page calls close. It starts
        /// empty, so a dialog closed any other way reports no results.
        /// </summary>
        private string[] _dialogResults = new string[] { };

        /// <summary>
        /// Flat key-to-string map parsed from JsonConfig. It is merged into the app state at load
        /// time, overriding or removing defaults.
        /// </summary>
        private readonly IDictionary<string, string> _jsonConfigDict = new Dictionary<string, string>();
        /// <summary>
        /// Reads and writes properties under the default dialog namespace. That namespace is the
        /// one RegisterJavaScript exposes to the page.
        /// </summary>
        private readonly PropertyManagerWrapper _propertyManager;
        /// <summary>
        /// Same property store, but under the customized namespace. Only GetProperty,
        /// UpdateProperty and SetCustomizedJavascriptProperties use it.
        /// </summary>
        private readonly PropertyManagerWrapper _customizedPropertyManager;
        private readonly EventCallbackRegistryWrapper _eventCallbackRegistry;
        private readonly JsRegistryWrapperFactory _registryWrapperFactory;
        private readonly JsRegistryWrapperFactory _customizedRegistryWrapperFactory;
        private readonly InterceptCloseHandler _interceptCloseHandler;
        private string _title = "";
        /// <summary>
        /// NaN means no limit has been set; the OnJSDialogSetMin/Max handlers replace these with
        /// the page's values.
        /// </summary>
        private double _minBrowserHeight = Double.NaN;
        private double _minBrowserWidth = Double.NaN;
        private double _maxBrowserHeight = Double.NaN;
        private double _maxBrowserWidth = Double.NaN;

        /// <summary>
        /// Raised when the page calls close, after DialogResult and DialogResults have been
        /// captured. Handlers can read them through GetDialogResult and GetDialogResults.
        /// </summary>
        public event EventHandler Close;

        public BrowserControlViewModel(CustomizedJavascriptApisRegistryInterface customizedApisNotary = null)
        {
            // A null registry is replaced by a no-op implementation, so the later registration
            // calls never have to check for null.
            _customizedJavascript = customizedApisNotary ?? new NullCustomizedJavascriptApis();
            _showTimeoutTimer = new Timer(10000);
            _showTimeoutTimer.Elapsed += _showTimeoutTimer_Elapsed;
            // Defaults are applied before the PropertyChanged handler is attached. Setting
            // Resizable to true here therefore does not trigger the border store-and-restore
            // logic.
            SetDefaultsForAttributes();

            PropertyChanged += BrowserControlViewModel_PropertyChanged;
            _errorPageTemplate = new DefaultErrorPage();

            _browserWindow = new BelreVo.Platform.Browser.BrowserWindow();
            // The view displays the browser window itself through this property.
            BrowserVisual = _browserWindow;
            RegisterBrowserEventHandlers();

            // Both the default property wrapper and the script registry are scoped to this name.
            // Page script sees the registered members under it.
            var defaultDialogName = "FDS.promise.controller.dialog";
            _propertyManager = new PropertyManagerWrapper(_browserWindow.propertyManager, defaultDialogName);
            _customizedPropertyManager = new PropertyManagerWrapper(_browserWindow.propertyManager, "FDS.promise.controller.dialog.customized");
            _registryWrapperFactory = new JsRegistryWrapperFactory(defaultDialogName);
            _customizedRegistryWrapperFactory = new JsRegistryWrapperFactory("FDS.promise.controller.dialog.customized");
            _eventCallbackRegistry = new EventCallbackRegistryWrapper(_browserWindow.jsEventCallbackRegistry, defaultDialogName);
            _interceptCloseHandler = InterceptCloseHandlerFactory.Create();
        }

        /// <summary>
        /// Sets the initial state: the dialog may close and may be resized, with a 3-unit border on
        /// the left, right and bottom and none on top.
        /// </summary>
        private void SetDefaultsForAttributes()
        {
            IsClosingAllowed = true;
            Resizable = true;
            ResizeBorderThickness=new Thickness(3, 0, 3, 3);
        }

        public void SetAppHwnd(IntPtr hwnd)
        {
            _browserWindow.AppHwnd = hwnd;
        }

        /// <summary>
        /// Two LoadEnded handlers are attached. _browserWindow_LoadEnded also calls
        /// browser_LoadEnded itself, except when it returns early.
        /// </summary>
        private void RegisterBrowserEventHandlers()
        {
            _browserWindow.Closed += browser_Closed;
            _browserWindow.Closing += browser_Closing;
            _browserWindow.LoadEnded += browser_LoadEnded;
            _browserWindow.LoadEnded += _browserWindow_LoadEnded;
        }


        private void browser_TitleChanged(object sender, BelreVo.Interop.BrowserMp.Ax._DBrowserEvents_TitleChangedEvent e)
        {
            Title = e.title;
        }

        /// <summary>
        /// Decides what a finished load means. A non-zero status is recorded first. Status 0 counts
        /// as success only after an error page or an HTML string was loaded; otherwise it falls
        /// through to the error page like any status other than 200. Example: status 404 is stored
        /// in _currentStatusCode, and LoadErrorPage renders it. When that page ends with status 0,
        /// _errorPageLoaded is set, so the dialog becomes ready. Status 200 is ready at once.
        /// </summary>
        private void _browserWindow_LoadEnded(int status)
        {
            if (status != 0)
            {
                _currentStatusCode = status;
            }
            else
            {
                if (_errorPageLoaded || _loadStringUsed)
                {
                    FireReadyToShowDialog();
                    // Secure whitelisting is switched off while the error page or string is
                    // loaded, and it is turned back on once the dialog is ready.
                    ReenableWhitelisting();
                    return;
                }
            }

            if (status != 200)
            {
                LoadErrorPage();
            }
            else
            {
                FireReadyToShowDialog();
                ReenableWhitelisting();
            }
            browser_LoadEnded(status);
        }

        private void ForceShowAfterTimeout()
        {
            _showTimeoutTimer.Enabled = true;
        }

        /// <summary>
        /// Runs when the show timer elapses. Enabled is checked again because FireShowRequested may
        /// already have disarmed the timer while this event was pending.
        /// </summary>
        void _showTimeoutTimer_Elapsed(object sender, ElapsedEventArgs e)
        {
            if(_showTimeoutTimer.Enabled)
            {
                // Writes a warning to the page's console before showing the dialog on the page's
                // behalf.
                PrintConsoleError("Show method on HtmlDialog was not called in a timely manner or at all. The HtmlDialog framework has invoked it for you, but you should take action to correct this problem.");
                FireShowRequested();
            }
        }

        /// <summary>
        /// Writes the message to the browser console by inserting it into a script string. Does
        /// nothing when there is no browser window.
        /// </summary>
        private void PrintConsoleError(string message)
        {
            if(_browserWindow == null) return;
            _browserWindow.ExecuteJavaScript($"console.error('{message}');");
        }

        private void ReenableWhitelisting()
        {
            _browserWindow.browser.DisableSecureWhitelisting(false);
        }

        /// <summary>
        /// Marks the browser as loaded and publishes the status for bindings.
        /// </summary>
        private void browser_LoadEnded(int status)
        {
            IsBrowserLoaded = true;
            Status = status;
            Log.Debug($"HtmlDialog loaded. Status = {status}");
        }

        private void browser_Closing(object sender, EventArgs e)
        {
            Log.Debug("HtmlDialog closing");
        }

        private void browser_Closed(object sender, EventArgs e)
        {
            Log.Debug("HtmlDialog closed");
        }

        /// <summary>
        /// Builds the error page from FallbackHtml when it has content. Otherwise it renders the
        /// default template with the recorded status code under the key ErrorCode.
        /// </summary>
        private void LoadErrorPage()
        {
            _errorPageLoaded = true;
            var errorPageHtml = "";
            if (String.IsNullOrWhiteSpace(FallbackHtml))
            {
                _errorPageTemplate.Session = new Dictionary<string, object> { {"ErrorCode", _currentStatusCode} };
                _errorPageTemplate.Initialize();
                errorPageHtml = _errorPageTemplate.TransformText();
            }
            else
            {
                errorPageHtml = FallbackHtml;
            }

            // The load is queued on the browser's dispatcher at ContextIdle priority, so it runs
            // after pending work and not inside the current load callback. Whitelisting is turned
            // off first, and _browserWindow_LoadEnded turns it back on.
            _browserWindow.Dispatcher.BeginInvoke((Action) (() =>
                                                                               {
                                                                                   _browserWindow.browser.DisableSecureWhitelisting(true);
                                                                                   _browserWindow.LoadString(errorPageHtml, "http://belrevo.com", false);
                                                                               } ),
                                   System.Windows.Threading.DispatcherPriority.ContextIdle);
        }

        /// <summary>
        /// Only reacts to changes of Resizable. When it turns false, the current thickness is saved
        /// and the border becomes zero. When it turns true, the saved thickness comes back. Because
        /// the Resizable setter ignores unchanged values, the saved value is not overwritten by a
        /// repeated false.
        /// </summary>
        private void BrowserControlViewModel_PropertyChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e)
        {
            if (e.PropertyName != "Resizable") return;
            if (!Resizable)
            {
                _storedResizeBorderThickness = ResizeBorderThickness;
            }
            
            ResizeBorderThickness = (Resizable) ? _storedResizeBorderThickness : new Thickness(0);
        }

        #region Javascript Execution

        ///<summary>
        /// The method for invoking the customized events in the javascript.
        /// </summary>
        /// 
        /// <param name="eventName">The javascript name</param>
        /// <param name="argument">The object arguments to the call</param>
        public void ExecuteCustomizedJSEvent(string eventName, object[] argument)
        {
            try
            {
                // Looks up the handler the page registered under the customized namespace. A
                // missing handler means nothing runs, and any exception is logged instead of
                // thrown.
                var customizedScript = _browserWindow.jsEventCallbackRegistry.Get(eventName, "FDS.promise.controller.dialog.customized");
                if (customizedScript != null) customizedScript.AsyncExecute(argument);
            }
            catch (Exception ex)
            {
                Log.Error($"Error executing the FDS.promise.controller.dialog.customized.{eventName} javascript handler", ex);
            }
        }

        ///<summary>
        /// The method for invoking the customized events in the javascript with return value.
        ///</summary>
        ///
        /// <param name="eventName">The javascript name</param>
        /// <param name="argument">The object arguments to the call</param>
        /// <param name="rvalCallback">The callback will be invoked with an object as a return argument so check the type before casting</param>
        public void ExecuteCustomizedJSEventWithReturnValue(string eventName, object[] argument, ReturnValueCallback rvalCallback)
        {
            try
            {
                // Same lookup as ExecuteCustomizedJSEvent. The callback receives the page's return
                // value asynchronously, and it is never invoked when no handler is registered.
                var customizedScript = _browserWindow.jsEventCallbackRegistry.Get(eventName, "FDS.promise.controller.dialog.customized");
                if (customizedScript != null) customizedScript.AsyncExecuteWithReturnValue(argument, rvalCallback);
            }
            catch (Exception ex)
            {
                Log.Error("Error executing the FDS.promise.controller.dialog.customized javascript handler", ex);
            }
        }

        /// <summary>
        /// Reads only properties in the customized namespace, not the default dialog ones.
        /// </summary>
        public object GetProperty(string propertyName)
        {
            return _customizedPropertyManager.Get(propertyName);
        }

        public void UpdateProperty(string propertyName, object value)
        {
            _customizedPropertyManager.Update(propertyName, value);
        }

        /// <summary>
        /// Lets the supplied customized registry add its own functions and event callbacks under
        /// the customized namespace.
        /// </summary>
        private void RegisterCustomizedJavascript()
        {
            var customizedJSRegistry = _customizedRegistryWrapperFactory.Create(_browserWindow);
            _customizedJavascript.RegisterCustomizedFunctions(customizedJSRegistry);
            _customizedJavascript.RegisterEventCallback(customizedJSRegistry); 
        }

        #endregion JavascriptApi

        /// <summary>
        /// Exposes the whole dialog API to the page under the default namespace. It runs from
        /// AfterSettingsLoadedButBeforeUrlLoaded, before any content loads, so page script can use
        /// it as soon as it runs.
        /// </summary>
        void RegisterJavaScript()
        {
            JsRegistryWrapper jsRegistry = _registryWrapperFactory.Create(_browserWindow);

            RegisterVersionAndInspectionJavaScript(jsRegistry);
            RegisterCoreJavaScript(jsRegistry);
            RegisterEvents(jsRegistry);
            RegisterLookAndFeelJavaScript(jsRegistry);
            RegisterDialogVisibilityJavaScript(jsRegistry);
            RegisterErrorPageJavaScript(jsRegistry);
        }

        void RegisterVersionAndInspectionJavaScript(JsRegistryWrapper jsRegistry)
        {
            jsRegistry.RegisterProperty("ApiVersion");
            jsRegistry.RegisterFunction("getMemberApiVersion", OnJSDialogGetMemberApiVersionFunction);
        }

        void RegisterCoreJavaScript(JsRegistryWrapper jsRegistry)
        {
            jsRegistry.RegisterProperty("Argument");
            jsRegistry.RegisterProperty("Arguments");
            jsRegistry.RegisterFunction("close", OnJSDialogClose);
            // The page writes these two properties before calling close. They are registered with
            // a read-only access type, and OnJSDialogClose reads them back through
            // _propertyManager.
            jsRegistry.RegisterProperty("DialogResults", BelreVo.Interop.BrowserMp.PropertyAccessType.ereadonly);
            jsRegistry.RegisterProperty("DialogResult", BelreVo.Interop.BrowserMp.PropertyAccessType.ereadonly);
        }

        void RegisterEvents(JsRegistryWrapper jsRegistry)
        {
            // Lets the page register an interceptClose callback, which InterceptClose later looks
            // up.
            jsRegistry.RegisterEvent("interceptClose");
        }

        void RegisterLookAndFeelJavaScript(JsRegistryWrapper jsRegistry)
        {
            jsRegistry.RegisterFunction("setResizeBorderThickness", OnJSDialogSetResizeBorderThickness);

            jsRegistry.RegisterProperty("ThemeName");
            jsRegistry.RegisterProperty("ThemeColor");
            jsRegistry.RegisterFunction("setTheme", OnJSDialogSetTheme);

            jsRegistry.RegisterFunction("setMinWidth", OnJSDialogSetMinWidth);
            jsRegistry.RegisterFunction("setMinHeight", OnJSDialogSetMinHeight);
            jsRegistry.RegisterFunction("setMaxWidth", OnJSDialogSetMaxWidth);
            jsRegistry.RegisterFunction("setMaxHeight", OnJSDialogSetMaxHeight);
            jsRegistry.RegisterFunction("setWidth", OnJSDialogSetWidth);
            jsRegistry.RegisterFunction("setHeight", OnJSDialogSetHeight);
            jsRegistry.RegisterFunction("setResizable", OnJSDialogSetResizable);
            jsRegistry.RegisterFunction("MoveDialogBy", OnJSMoveDialogBy);
            jsRegistry.RegisterFunction("SetDialogPosition", OnJSSetDialogPosition);
            jsRegistry.RegisterFunction("GetDialogPosition", OnJSGetDialogPosition);
        }

        void RegisterDialogVisibilityJavaScript(JsRegistryWrapper jsRegistry)
        {
            // The page calls show when it is ready to appear. That also disarms the forced-show
            // timer.
            jsRegistry.RegisterFunction("show", OnJSDialogShow);
            jsRegistry.RegisterFunction("hide", OnJSDialogHide);
        }

        void RegisterErrorPageJavaScript(JsRegistryWrapper jsRegistry)
        {
            jsRegistry.RegisterFunction("getStatusCode", OnJSDialogGetStatusCodeFunction);
        }

        #region View related members

        /// <summary>
        /// Setting NaN through SetCurrentValue returns the browser to automatic sizing without
        /// replacing any bindings on those properties.
        /// </summary>
        public void InvalidateCurrentSizes()
        {
            _browserWindow.SetCurrentValue(FrameworkElement.HeightProperty, double.NaN);
            _browserWindow.SetCurrentValue(FrameworkElement.WidthProperty, double.NaN);
        }

        ///<summary>
        /// Tell the controller that it is safe to move the keyboard focus, after the browser is visible. 
        ///</summary>
        public void NotifyReadyForFocus()
        {
            if (_browserWindow != null && _browserWindow.browser != null)
            {
                _browserWindow.browser.Focus();
            }
        }

        public void NotifyScreenPositionChanged()
        {
            _browserWindow.OnScreenPositionChanging();
        }

        /// <summary>
        /// Sets the browser height as a current value and then asks the view to resynchronize its
        /// size.
        /// </summary>
        public void SetCurrentHeight(double height)
        {
            _browserWindow.SetCurrentValue(FrameworkElement.HeightProperty, height);

            // The layout engine should notice the change to browser height when processing it's unsynced queue but it doesn't -- so we must manually signal to the view
            FireSyncSizeRequested();
        }

        public void SetCurrentWidth(double width)
        {
            _browserWindow.SetCurrentValue(FrameworkElement.WidthProperty, width);

            // The layout engine should notice the change to browser width when processing it's unsynced queue but it doesn't -- so we must manually signal to the view
            FireSyncSizeRequested();
        }
        #endregion

        /// <summary>
        /// Returns false when the page has not registered an interceptClose callback. Otherwise the
        /// handler decides, using the page's callback, whether the close is intercepted.
        /// </summary>
        public bool InterceptClose()
        {
            IJavaScriptFunction interceptCallback = _eventCallbackRegistry.GetCallback("interceptClose");
            if (interceptCallback == null) return false;
            return _interceptCloseHandler.HandleInterceptClose(interceptCallback);
        }

        #region Notification Callbacks
        void OnJSDialogShow(Array args, ref object result)
        {
            FireShowRequested();
        }

        void OnJSDialogHide(Array args, ref object result)
        {
            FireHideRequested();
        }

        /// <summary>
        /// Returns the last non-zero load status, which lets an error page show why loading failed.
        /// </summary>
        void OnJSDialogGetStatusCodeFunction(Array args, ref object result)
        {
            result = _currentStatusCode;
        }

        /// <summary>
        /// Takes the member name from the first argument and returns its entry from the API
        /// introduction table.
        /// </summary>
        void OnJSDialogGetMemberApiVersionFunction(Array args, ref object result)
        {
            var memberName = (string) args.GetValue(0);
            result = HtmlDialogApiConstants.APIIntroductionTable[memberName];
        }

        /// <summary>
        /// Setting Resizable to false also zeroes the resize border through the PropertyChanged
        /// handler.
        /// </summary>
        void OnJSDialogSetResizable(Array args, ref object result)
        {
            var resizable = System.Convert.ToBoolean(args.GetValue(0));

            Resizable = resizable;
        }

        /// <summary>
        /// The limit is applied to the browser directly and mirrored into a bindable property, so
        /// the view can constrain its own window as well.
        /// </summary>
        void OnJSDialogSetMaxWidth(Array args, ref object result)
        {
            var width = System.Convert.ToDouble(args.GetValue(0));

            _browserWindow.MaxWidth = width;
            MaxBrowserWidth = width;
        }

        void OnJSDialogSetMaxHeight(Array args, ref object result)
        {
            var height = System.Convert.ToDouble(args.GetValue(0));

            _browserWindow.MaxHeight = height;
            MaxBrowserHeight = height;
        }

        /// <summary>
        /// Unlike the min/max handlers, this changes only the current width. It leaves the limits
        /// alone and triggers a size sync.
        /// </summary>
        void OnJSDialogSetWidth(Array args, ref object result)
        {
            var width = System.Convert.ToDouble(args.GetValue(0));

            SetCurrentWidth(width);
        }

        void OnJSDialogSetHeight(Array args, ref object result)
        {
            var height = System.Convert.ToDouble(args.GetValue(0));

            // Sets the height as a current value and then calls SetCurrentHeight with the same
            // height, which sets it again and requests a size sync.
            _browserWindow.SetCurrentValue(FrameworkElement.HeightProperty, height);

            SetCurrentHeight(height);
        }

        void OnJSDialogSetMinWidth(Array args, ref object result)
        {
            var width = System.Convert.ToDouble(args.GetValue(0));

            _browserWindow.MinWidth = width;
            MinBrowserWidth = width;
        }

        void OnJSDialogSetMinHeight(Array args, ref object result)
        {
            var height = System.Convert.ToDouble(args.GetValue(0));

            _browserWindow.MinHeight = height;
            MinBrowserHeight = height;
        }

        /// <summary>
        /// Either argument may be missing, non-string or blank. Blank values fall back to the
        /// BelreVo theme and Carbon color before the known theme is looked up.
        /// </summary>
        void OnJSDialogSetTheme(Array args, ref object result)
        {
            // The as casts turn non-string arguments into null, so those arguments get the
            // defaults below.
            var theme = args.GetValue(0) as string;
            var color = args.GetValue(1) as string;

            if (String.IsNullOrWhiteSpace(theme))
            {
                theme = "BelreVo";
            }

            if (string.IsNullOrWhiteSpace(color))
            {
                color = "Carbon";//SET TO THE DEFAULT COLOR
            }

            // Looks up the known theme for the name and color pair, then tells the view to apply
            // it.
            Theme = ThemeInfo.GetKnownTheme(theme, color);

            FireSetThemeRequested();
        }
        #endregion

        /// <summary>
        /// Maps 1, 2 or 4 numeric arguments onto a Thickness. Four values are taken in Thickness
        /// order: left, top, right, bottom. Two values are horizontal then vertical, so (5, 2)
        /// becomes 5, 2, 5, 2. One value is used on every side. Any other count throws.
        /// </summary>
        void OnJSDialogSetResizeBorderThickness(Array args, ref object result)
        {
            var doubleArr = args.Cast<object>().Select(System.Convert.ToDouble).ToArray();
            switch (doubleArr.Count())
            {
                case 4:
                    ResizeBorderThickness = new Thickness(doubleArr[0], doubleArr[1], doubleArr[2], doubleArr[3]);
                    break;
                case 2:
                    ResizeBorderThickness = new Thickness(doubleArr[0], doubleArr[1], doubleArr[0], doubleArr[1]);
                    break;
                case 1:
                    ResizeBorderThickness = new Thickness(doubleArr[0]);
                    break;
                default:
                    throw new ArgumentException("SetResizeBorderdThickness requires 1, 2 or 4 arguments");
            }
        }
        /// <summary>
        /// Tells the intercept-close handler to cancel a pending close.
        /// </summary>
        void OnJSDialogCancelClose(Array args, ref object result)
        {
            _interceptCloseHandler.CancelClose();
        }

        /// <summary>
        /// Captures what the page left in DialogResults and DialogResult before raising Close.
        /// Entries of DialogResults that are not strings become null, a missing array becomes
        /// empty, and a missing DialogResult becomes an empty string.
        /// </summary>
        void OnJSDialogClose(Array args, ref object result)
        {
            var inputDialogResults = _propertyManager.Get("DialogResults") as Array;
            _dialogResults = inputDialogResults == null ?
                new string[] { } :
                inputDialogResults.Cast<object>().Select( o => o as string ).ToArray();

            string inputDialogResult = _propertyManager.Get("DialogResult") as string;
            _dialogResult = inputDialogResult ?? "";
            Log.Debug($"FDS.controller.dialog.Close invoked. DialogResults = [{string.Join(", ", _dialogResults)}] DialogResult = [{_dialogResult}]");
            Close?.Invoke(this, new EventArgs());
            // Cleared after the Close handlers have run, so they still see the browser as loaded.
            IsBrowserLoaded = false;
        }

        public event EventHandler SyncSizeRequested;
        void FireSyncSizeRequested()
        {
            SyncSizeRequested?.Invoke(this, new EventArgs());
        }

        public event EventHandler SetThemeRequested;
        void FireSetThemeRequested()
        {
            SetThemeRequested?.Invoke(this, new EventArgs());
        }

        public event EventHandler ReadyToShowDialog;
        void FireReadyToShowDialog()
        {
            ReadyToShowDialog?.Invoke(this, new EventArgs());
        }

        public event EventHandler ShowRequested;
        /// <summary>
        /// Disarms the forced-show timer before raising the event, whether the page, the timer or
        /// anything else asked for show.
        /// </summary>
        void FireShowRequested()
        {
            _showTimeoutTimer.Enabled = false;
            ShowRequested?.Invoke(this, new EventArgs());
        }

        public event EventHandler HideRequested;
        void FireHideRequested()
        {
            HideRequested?.Invoke(this, new EventArgs());
        }

        public event EventHandler<MoveEventArgs> MoveDialogByRequested;
        /// <summary>
        /// The move arguments go to the view, whose handler may adjust Left and Top. The resulting
        /// position is returned to the page as [left, top]. Non-numeric input is logged and leaves
        /// the result unset.
        /// </summary>
        void OnJSMoveDialogBy(Array args, ref object result)
        {
            try
            {
                var eventArgs = new MoveEventArgs(System.Convert.ToDouble(args.GetValue(0)), System.Convert.ToDouble(args.GetValue(1)));
                MoveDialogByRequested?.Invoke(this, eventArgs);
                result = new double[] { eventArgs.Left, eventArgs.Top };
            }
            catch (FormatException e)
            {
                Log.Error("MoveDialogBy requires a valid numeric input", e);
            }
        }

        public event EventHandler<MoveEventArgs> SetDialogPositionRequested;
        void OnJSSetDialogPosition(Array args, ref object result)
        {
            try
            {
                var eventArgs = new MoveEventArgs(System.Convert.ToDouble(args.GetValue(0)), System.Convert.ToDouble(args.GetValue(1)));
                SetDialogPositionRequested?.Invoke(this, eventArgs);
                result = new double[] { eventArgs.Left, eventArgs.Top };
            }
            catch (FormatException e)
            {
                Log.Error("SetDialogPosition requires a valid numeric input", e);
            }
        }

        public event EventHandler<MoveEventArgs> GetDialogPositionRequested;
        /// <summary>
        /// Handlers fill in the current position on the empty event arguments, and the page gets it
        /// back as [left, top].
        /// </summary>
        void OnJSGetDialogPosition(Array args, ref object result)
        {
            var eventArgs = new MoveEventArgs();
            GetDialogPositionRequested?.Invoke(this, eventArgs);
            result = new double[] { eventArgs.Left, eventArgs.Top };
        }

        #region Properties

        public string Url
        {
            get { return _url; }
            set 
            {
                _url = value;
                RaisePropertyChanged("Url");
            }
        }

        public string Html
        {
            get { return _html; }
            set
            {
                _html = value;
                RaisePropertyChanged("Html");
            }
        }

        public string Service { get; set; }

        public string FallbackHtml { get; set; }

        /// <summary>
        /// Blank values are ignored and keep the previous config. Otherwise the JSON root must be
        /// an object whose properties become string entries in _jsonConfigDict, and the map is
        /// cleared first so that no keys remain from an earlier config.
        /// </summary>
        public string JsonConfig
        {
            get { return _jsonConfig; }
            set
            {
                if (String.IsNullOrWhiteSpace(value))
                {
                    return;
                }

                _jsonConfig = value;

                var configObject = Newtonsoft.Json.Linq.JObject.Parse(_jsonConfig);

                if(configObject.Type != Newtonsoft.Json.Linq.JTokenType.Object)
                {
                    throw new InvalidOperationException("JsonConfig root type must be an object. Properties on this object will be mapped to the browser component configuration");
                }
                _jsonConfigDict.Clear();

                foreach (var item in configObject)
                {
                    //This entire json object is just a IDictionary<string, string>
                    _jsonConfigDict[item.Key] = item.Value.Value<string>();
                }
            }
        }

        /// <summary>
        /// Applies the JsonConfig entries on top of the default app state. A value of _novalue_ for
        /// a key the state already holds removes that key. Every other entry overwrites or adds the
        /// key with its string value.
        /// </summary>
        private void MergeJsonConfigWithAppState(IDictionary<string, object> appState)
        {
            foreach(var item in _jsonConfigDict)
            {
                //Value of "_novalue_" is a bit of a hack. The intent is to proxy through a mechanism for informing an application they
                //aren't supporting a certain behavior which would usually be set via one of these settings in appstate. This allows us to revert the setting
                //we would normally put in place back to it's default value.
                if (item.Value == "_novalue_" && appState.ContainsKey(item.Key))
                {
                    appState.Remove(item.Key);
                }
                else
                {
                    appState[item.Key] = item.Value;
                }
            }
        }

        /// <summary>
        /// Order matters here. Settings load first, then the script API and properties are
        /// registered, and only then does content load. Html takes precedence over Url. Requires
        /// Theme to be set beforehand, because SetProperties reads its Name and Color.
        /// </summary>
        public void Load()
        {
            var appState = DefaultAppStateFactory.Create();
            _browserWindow.LoadFromAppState(
                appState,
                browserConfiguration: new BrowserConfiguration(appState),
                browserState: new CombinedBrowserStateDecorator(appState),
                customConfiguration: new CustomConfiguration(appState),
                browserApp: new BrowserApplicationInterface(),
                navigationProperties: new NullNavigationProperties(),
                dirtyState: new NullApplicationDirtyState()
            );

            AfterSettingsLoadedButBeforeUrlLoaded();

            if (!String.IsNullOrWhiteSpace(Html))
            {
                LoadFromHtml(appState);
                return;
            }

            System.Uri url;
            try
            {
                // RelativeOrAbsolute accepts both forms; a string that fails to parse sends the
                // dialog to the error page.
                url = new System.Uri(Url, System.UriKind.RelativeOrAbsolute);
            }
            catch (UriFormatException ex)
            {
                Log.Error($"HtmlDialog requires a valid url: {Url}", ex);
                LoadErrorPage();
                return;
            }

            if (url.IsAbsoluteUri)
            {
                LoadAbsoluteUrl(Url, appState);
                return;
            }
            LoadRelativeUrl(Url, appState);
        }

        /// <summary>
        /// Merges the config into the app state and navigates straight to the full URL.
        /// </summary>
        void LoadAbsoluteUrl(string absoluteUrl, IDictionary<string, object> appState)
        {
            MergeJsonConfigWithAppState(appState);
            _browserWindow.LoadUrl(absoluteUrl);
        }

        /// <summary>
        /// Sets _loadStringUsed first, so the status 0 that a string load reports is treated as
        /// success.
        /// </summary>
        void LoadFromHtml(IDictionary<string, object> appState)
        {
            _loadStringUsed = true;
            MergeJsonConfigWithAppState(appState);
            _browserWindow.LoadString(Html, "http://belrevo.com", false);
        }

        /// <summary>
        /// A relative URL only has meaning together with a service name. Without one the error page
        /// is shown and nothing else loads.
        /// </summary>
        void LoadRelativeUrl(string relativeUrl, IDictionary<string, object> appState)
        {
            if (String.IsNullOrEmpty(Service))
            {
                Log.Error("HtmlDialog was given a relative Url but an empty or unspecified service name.");
                LoadErrorPage();
                return;
            }

            UpdateAppStateWithServiceInformation(relativeUrl, appState);
            _browserWindow.LoadInitialUrl();
        }

        /// <summary>
        /// Stores the service name and relative path in the app state and merges the config. The
        /// browser is then updated from that state before LoadInitialUrl navigates.
        /// </summary>
        void UpdateAppStateWithServiceInformation(string relativeUrl, IDictionary<string, object> appState)
        {
            appState["SERVICE_NAME"] = Service;
            appState["SERVICE_LOCATION"] = relativeUrl;

            MergeJsonConfigWithAppState(appState);

            _browserWindow.UpdateFromAppState(appState);
        }

        /// <summary>
        /// Starts the forced-show timer and registers the default and customized script APIs with
        /// their initial values. It also starts tracking the page title. This runs after settings
        /// load and before any content load.
        /// </summary>
        private void AfterSettingsLoadedButBeforeUrlLoaded()
        {
            ForceShowAfterTimeout();
            RegisterJavaScript();
            RegisterCustomizedJavascript();
            SetProperties();
            SetCustomizedJavascriptProperties();
            _browserWindow.browser.TitleChanged += browser_TitleChanged;
        }

        private void SetCustomizedJavascriptProperties()
        {
            // A second customized registry is created here so that customized properties can be
            // registered. Their initial values are then written through the customized property
            // manager.
            var customizedJSRegistry = _customizedRegistryWrapperFactory.Create(_browserWindow);
            _customizedJavascript.RegisterCustomizedProperty(customizedJSRegistry);
            _customizedJavascript.SetCustomizedProperties(_customizedPropertyManager.Update);
        }

        void SetProperties()
        {
            // These values are visible to the page before it loads. Null Arguments and Argument
            // become an empty array and an empty string.
            _propertyManager.Update("ApiVersion", "2013.10");
            _propertyManager.Update("Arguments", Arguments ?? new object[] { });
            _propertyManager.Update("Argument", Argument ?? "");
            _propertyManager.Update("ThemeName", _theme.Name);
            _propertyManager.Update("ThemeColor", _theme.Color);
        }

        /// <summary>
        /// Empty until the page calls close.
        /// </summary>
        public string[] GetDialogResults()
        {
            return _dialogResults;
        }

        public string GetDialogResult()
        {
            return _dialogResult;
        }

        public int Status
        {
            get { return _status; }
            set 
            {
                _status = value;
                RaisePropertyChanged("Status");
            }
        }

        public bool IsBrowserLoaded
        {
            get { return _isBrowserLoaded; }
            set 
            {
                _isBrowserLoaded = value;
                RaisePropertyChanged("IsBrowserLoaded");
            }
        }

        public string Title
        {
            get {
                return _title;
            }
            set {
                _title = value;
                RaisePropertyChanged("Title");
            }
        }

        /// <summary>
        /// Set once in the constructor to the browser window; the setter is private.
        /// </summary>
        public Visual BrowserVisual
        {
            get { return _browserVisual; }
            private set 
            {
                _browserVisual = (Visual)value;
                RaisePropertyChanged("BrowserVisual");            
            }
        }


        public Array Arguments
        {
            get { return _arguments; }
            set 
            {
                _arguments = value;
                RaisePropertyChanged("Arguments");           
            }
        }

        public string Argument
        {
            get { return _argument; }
            set 
            {
                _argument = value;
                RaisePropertyChanged("Argument");            
            }
        }

        public Thickness ResizeBorderThickness
        {
            get { return _resizeBorderThickness; }
            set
            {
                _resizeBorderThickness = value;
                RaisePropertyChanged("ResizeBorderThickness");            
            }
        }

        /// <summary>
        /// Raises PropertyChanged only on a real change. The resize border store-and-restore logic
        /// depends on that.
        /// </summary>
        public bool Resizable
        {
            get { return _resizable; }
            set 
            {
                if (_resizable == value) return;
                _resizable = value;
                RaisePropertyChanged("Resizable");            
            }
        }

        public double MinBrowserHeight
        {
            get { return _minBrowserHeight; }
            set
            {
                _minBrowserHeight = value;
                RaisePropertyChanged("MinBrowserHeight");
            }
        }

        public double MinBrowserWidth
        {
            get { return _minBrowserWidth; }
            set
            {
                _minBrowserWidth = value;
                RaisePropertyChanged("MinBrowserWidth");
            }
        }

        public double MaxBrowserHeight
        {
            get { return _maxBrowserHeight; }
            set
            {
                _maxBrowserHeight = value;
                RaisePropertyChanged("MaxBrowserHeight");
            }
        }

        public double MaxBrowserWidth
        {
            get { return _maxBrowserWidth; }
            set
            {
                _maxBrowserWidth = value;
                RaisePropertyChanged("MaxBrowserWidth");
            }
        }

        public ThemeInfo Theme
        {
            get { return _theme; }
            set 
            {
                _theme = value;
                RaisePropertyChanged("Theme");
            }
        }

        public bool IsClosingAllowed
        {
            get { return _isClosingAllowed; }
            private set 
            {
                _isClosingAllowed = value;
                RaisePropertyChanged("IsClosingAllowed");
            }
        }
        #endregion

        /// <summary>
        /// Sets the browser height as a local value. SetCurrentHeight, by contrast, sets a current
        /// value and requests a size sync.
        /// </summary>
        public void SetBrowserHeight(double height)
        {
            _browserWindow.Height = height;
        }

        public void SetBrowserWidth(double width)
        {
            _browserWindow.Width = width;
        }

        /// <summary>
        /// Stops the forced-show timer and detaches the title handler that
        /// AfterSettingsLoadedButBeforeUrlLoaded attached, then disposes the browser. Each step
        /// checks for null.
        /// </summary>
        public void Dispose()
        {
            if(_showTimeoutTimer != null) _showTimeoutTimer.Dispose();

            if (_browserWindow != null && _browserWindow.browser != null)
            {
                _browserWindow.browser.TitleChanged -= browser_TitleChanged;
            }

            if (_browserWindow != null)
            {
                _browserWindow.DisposeBrowser();
            }
        }
    }
}
