/*
 * Hosts a browser control in a WPF window that is configured from a key/value state dictionary and
 * wired to a QuickReport controller. The constructor reads the state, builds or reuses the browser
 * in InitBrowser, and only then creates the XAML content and sizes the window. If the state has a
 * QR_DEDICATED_BROWSER key, the control comes from QRBrowserCache and stays alive after the window
 * closes. Otherwise a fresh control is created and disposed on close. Page script reaches the
 * controller through the "QR" promise hook, which uses the static controller field shared by every
 * dialog.
 */
using log4net;
using log4net.Config;
using log4net.Core;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Data;
using System.Runtime;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using BelreVo.Platform.ApplicationInterface;
using BelreVo.Platform.Browser;
using BelreVo.Platform.Browser.JavascriptRegistration;

namespace QuickReportUI
{
    /// <summary>
    /// Interaction logic for QRBrowserDlg.xaml
    /// </summary>
    internal partial class QRBrowserDlg : Window
    {
        /// <summary>
        /// Debug options. When not null, they switch secure whitelisting on the underlying browser.
        /// </summary>
        QRBrowserDebug qrBrowserDebug;
        /// <summary>
        /// Configuration keys read here include URL, SERVICE_NAME, SERVICE_LOCATION,
        /// QR_DEDICATED_BROWSER, QR_JS_COMMAND, QR_JS_REFRESH_COMMAND and WINDOW_PREFER_SIZE.
        /// </summary>
        Dictionary<string, object> qrBrowserState;
        /// <summary>
        /// Static so the static JSHookQRPromise can reach it. Constructing any dialog or calling
        /// CleanUpDeps clears it for all dialogs.
        /// </summary>
        static QRBrowserCtrl qrBrowserControl;
        BelreVo.Platform.Browser.BrowserControl browserControl;
        /// <summary>
        /// Set only on the dedicated path, so it is read only behind bUsingDedicatedBrowser checks.
        /// </summary>
        QRBrowserCacheInstance browserCacheInstance;
        bool bUsingDedicatedBrowser;

        /// <summary>
        /// The flag must be set before InitBrowser, which branches on it. InitBrowser must run
        /// before the Content assignment so that browserControl exists.
        /// </summary>
        public QRBrowserDlg(Dictionary<string, object> qrBrowserState_, QRBrowserDebug qrBrowserDebug_)
        {
            this.qrBrowserDebug = qrBrowserDebug_;
            this.qrBrowserState = qrBrowserState_;
            qrBrowserControl = null;
            
            bUsingDedicatedBrowser = qrBrowserState.ContainsKey("QR_DEDICATED_BROWSER");

            InitBrowser();

            InitializeComponent();
            ResizeDialog();

            base.Content = browserControl;
        }

        /// <summary>
        /// The hook does nothing with requests until this is called, because the field is null
        /// after construction.
        /// </summary>
        public void SetController(QRBrowserCtrl qrBrowserControl_)
        {
            qrBrowserControl = qrBrowserControl_;
        }

        /// <summary>
        /// This drops these references but leaves browserControl and the event subscriptions in
        /// place.
        /// </summary>
        public void CleanUpDeps()
        {
            qrBrowserDebug = null;
            qrBrowserControl = null;
            qrBrowserState = null;
        }
        
        /// <summary>
        /// WINDOW_PREFER_SIZE holds JSON such as {"height":600,"width":800}, which sets Height 600
        /// and Width 800. A missing key leaves that dimension at its XAML value.
        /// </summary>
        private void ResizeDialog()
        {
            if (qrBrowserState == null)
                return;

            if (qrBrowserState.ContainsKey("WINDOW_PREFER_SIZE") == false)
                return;

            Dictionary<string, int> size = JsonConvert.DeserializeObject<Dictionary<string, int>>(qrBrowserState["WINDOW_PREFER_SIZE"].ToString());
            if (size == null)
                return;

            if (size.ContainsKey("height"))
            {
                base.Height = size["height"];
            }
            if (size.ContainsKey("width"))
            {
                base.Width = size["width"];
            }
        }

        /////////////////////////////////////////////////////////////////////
        // BrowserControl Events and handlers.
        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            // Receive the title change notification
            browserControl.TitleChanged += new BrowserControl.TitleChangedHandler(browserControl_TitleChanged);

            // Both Closed and Closing from the browser close this window.
            browserControl.Closed += new EventHandler(browserControl_RequestClose);
            browserControl.Closing += new EventHandler(browserControl_RequestClose);
            browserControl.LoadEnded += new BrowserControl.LoadEndedHandler(browserControl_LoadEnded);
            
            // The window's own Closed event is where these subscriptions are undone.
            base.Closed += new EventHandler(BrowserContainerWindow_Closed);
            LocationChanged += WindowLocationChanged;
        }
        // This callback is used to show a title change on the workspace document tab and window title.
        void browserControl_TitleChanged(string title)
        {
            // The cache keeps the title so that a later dialog reusing the same dedicated browser
            // can restore it without a reload.
            this.Title = title;
            if (bUsingDedicatedBrowser)
            {
                browserCacheInstance.Title = title;
            }
        }
        private void browserControl_RequestClose(object sender, EventArgs e)
        {
            this.Close();
        }
        void browserControl_LoadEnded(int status)
        {
            // Only an HTTP 200 load marks a cached browser as loaded. Any other status leaves it
            // eligible for removal on close.
            if (bUsingDedicatedBrowser && status == 200)
            {
                browserCacheInstance.LoadEnded = true;
            }
        }
        /// <summary>
        /// Handlers are removed because a dedicated control outlives this window. Otherwise a later
        /// load would call into a closed dialog.
        /// </summary>
        void BrowserContainerWindow_Closed(object sender, EventArgs e)
        {
            browserControl.TitleChanged -= new BrowserControl.TitleChangedHandler(browserControl_TitleChanged);
            browserControl.Closed -= new EventHandler(browserControl_RequestClose);
            browserControl.Closing -= new EventHandler(browserControl_RequestClose);
            browserControl.LoadEnded -= new BrowserControl.LoadEndedHandler(browserControl_LoadEnded);

            if (bUsingDedicatedBrowser)
            {
                // The cached control is detached from this window so another dialog can host it.
                // It is not disposed.
                this.Content = null;

                if (browserCacheInstance.LoadEnded == false)
                {
                    // A dedicated browser that never finished a 200 load is removed from the cache
                    // by name.
                    QRBrowserCache.RemoveInstance(browserCacheInstance.Name);
                }
            }
            else
            {
                // A non-dedicated control belongs to this window alone and is disposed with it.
                browserControl.DisposeBrowser();
            }
        }

        void WindowLocationChanged(object sender, EventArgs e)
        {
            // Call OnScreenPositionChanging to acknowledge a screen or window positional change (e.g. switched monitors, monitor moved, window moved)
            ((BelreVo.Interop.BrowserMp.Ax.AxBrowserMp)this.browserControl.BrowserWindow.browser).OnScreenPositionChanging();
        }

        /////////////////////////////////////////////////////////////////////
        private void LoadStateAboutBlank()
        {
            // This copies the state without the service and URL keys and adds an empty URL. For
            // example, {URL:u, SERVICE_NAME:s, X:1} becomes {X:1, URL:""}.
            Dictionary<string, object> AboutBlankState = new Dictionary<string, object>();
            foreach (KeyValuePair<string, object> entry in qrBrowserState)
            {
                if (entry.Key != "SERVICE_NAME"
                    && entry.Key != "SERVICE_LOCATION"
                    && entry.Key != "URL")
                {
                    AboutBlankState.Add(entry.Key, entry.Value);
                }
            }
            AboutBlankState.Add("URL", "");
            browserControl.LoadFromAppState(AboutBlankState);
        }
        private void LoadDedicatedBrowser()
        {
            // The key's value is cast to string and used as the cache instance name.
            browserCacheInstance = QRBrowserCache.GetBrowserInstance((string)qrBrowserState["QR_DEDICATED_BROWSER"]);
            browserControl = browserCacheInstance.browserControl;

            string jsRefreshCommand = "";
            if (qrBrowserState.ContainsKey("QR_JS_REFRESH_COMMAND"))
            {
                jsRefreshCommand = (string)qrBrowserState["QR_JS_REFRESH_COMMAND"];
            }

            // Already exists - Just refresh it
            if (browserCacheInstance.AlreadyExecuted()
                && !string.IsNullOrEmpty(jsRefreshCommand))
            {
                // The title is restored from the cache because no reload will raise TitleChanged.
                this.Title = browserCacheInstance.Title;
                browserControl.ExecuteJavaScript(jsRefreshCommand);
            }
            else
            {
                // The order is: blank state, register the hook, apply the full state, then load
                // the URL. The hook is therefore in place before the real page loads.
                LoadStateAboutBlank();
                RegisterJSHook();
                browserControl.UpdateFromAppState(qrBrowserState);
                browserControl.BrowserWindow.LoadInitialUrl();
                // The instance is marked so that later dialogs take the refresh path.
                browserCacheInstance.SetExecutedFirstTime();
            }
        }
        private void LoadRegularBrowser()
        {
            // This runs the same load sequence as the first dedicated load, on a new control.
            browserControl = new BrowserControl();
            LoadStateAboutBlank();
            RegisterJSHook();

            browserControl.UpdateFromAppState(qrBrowserState);
            browserControl.BrowserWindow.LoadInitialUrl();
        }

        private void InitBrowser()
        {
            if (bUsingDedicatedBrowser)
            {
                LoadDedicatedBrowser();
            }
            else
            {
                LoadRegularBrowser();
            }

            // This casts the hosted browser to the ActiveX type to reach its whitelisting switch.
            if (qrBrowserDebug != null)
            {
                ((BelreVo.Interop.BrowserMp.Ax.AxBrowserMp)this.browserControl.BrowserWindow.browser).DisableSecureWhitelisting(qrBrowserDebug.DisableSecureWhitelisting);
            }

            // This runs after either load path, including a dedicated refresh. An empty or missing
            // value is skipped.
            if (qrBrowserState.ContainsKey("QR_JS_COMMAND")
                && !string.IsNullOrEmpty((string)qrBrowserState["QR_JS_COMMAND"]))
            {
                browserControl.ExecuteJavaScript((string)qrBrowserState["QR_JS_COMMAND"]);
            }
        }

        private static void JSHookQRPromise(Array arguments, ref object result)
        {
            try
            {
                // The first argument is the command string, that looks like QR.QRPBelreVoQR.Do?QRCOMMAND=UPDATE&QRCOLUMN=Price&Row=0|8|9&QRVALS=120.12&QRSERVICE=QuickReport
                if (arguments.Length > 0)
                {
                    // A non-string first argument gives null here, and that null is passed to the
                    // controller.
                    string stCommand = arguments.GetValue(0) as string;

                    if (qrBrowserControl != null)
                    {
                        // The controller writes the reply into result.
                        qrBrowserControl.HandleQRRequest(stCommand, ref result);
                    }
                    // After a first argument is present, this returns without touching result,
                    // even when no controller is set.
                    return;
                }
            }
            catch
            {
                result = JavaScriptObjectBuilder.FromObject("");
            }
            // This line is reached when there are no arguments or after an exception, and it
            // answers the page with an empty string.
            result = JavaScriptObjectBuilder.FromObject("");
        }

        private void RegisterJSHook()
        {
            // This makes JSHookQRPromise callable from page script through the browser's async
            // promise registry.
            browserControl.BrowserWindow.jsPromiseRegistry.RegisterAsyncFunction("JsonOption", "QR", JSHookQRPromise);
        }
    }
}
