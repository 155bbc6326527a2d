/*
 * Adapts a WebView2 control to IBrowserControlWrapper. The constructor needs CoreWebView2 already
 * initialized, because it adds request filters for fixed host patterns and wraps the control in a
 * JavaScript bridge and request helpers. LoadSettings picks a URL from the configuration and
 * queues navigation on the control's dispatcher. Function registration goes through the bridge.
 * Static helpers decide whether WebView2 may be used and where its user data lives.
 */
using System;
using System.Collections.Generic;
using System.IO;
using BelreVo.OiRemote.Common;
using BelreVo.OiRemote.PrimitiveHandlers.Helpers;
using BelreVo.OiRemote.Windows.Interfaces;
using BelreVo.BrowserUtilities.Services;
using BelreVo.Utilities.Atlas;
using Microsoft.Web.WebView2.Core;
using Microsoft.Web.WebView2.Wpf;
using BelreVo.Platform.Browser.JavascriptRegistration;
using System.Windows.Threading;
using System.Linq;


namespace BelreVo.OiRemote.Windows.Services
{
    /// <summary>
    /// Contains an embedded WebView2 control to allow for WebView2 transition.
    /// </summary>
    public class WebView2BrowserControlWrapper : IBrowserControlWrapper
    {
        private readonly WebView2 _webView;
        private readonly WebView2JavaScriptBridge _bridge;
        private readonly KongServiceTranslator _translator;
        private readonly LimaRequestInterceptor _tokenSetter;

        /// <summary>
        /// Written by LoadSettings and read when the queued navigation runs, so a later
        /// LoadSettings call before that point changes the URL it goes to.
        /// </summary>
        private string _pendingNavigationUrl;

        public WebView2BrowserControlWrapper(WebView2 webView)
        {
            // CoreWebView2 is read in the loop below, so EnsureCoreWebView2Async must have
            // completed before this wrapper is built, or that access fails.
            _webView = webView ?? throw new ArgumentNullException(nameof(webView));
            _bridge = new WebView2JavaScriptBridge(webView);
            _translator = new KongServiceTranslator();
            _tokenSetter = new LimaRequestInterceptor(webView);

            // need to filter based on belrevo host names
            foreach (string belreVoHostFilter in BelreVoHostFilters)
            {
                // Each pattern makes matching requests raise WebResourceRequested for every
                // resource context.
                _webView.CoreWebView2.AddWebResourceRequestedFilter(belreVoHostFilter,
                    CoreWebView2WebResourceContext.All);
            }
        }

        public void LoadSettings(IDictionary<string, object> configuration)
        {
            // TryGetValue leaves a value null when its key is absent; the values are objects and
            // are used below only when they are strings.
            configuration.TryGetValue("SERVICE_NAME", out var serviceName);
            configuration.TryGetValue("SERVICE_LOCATION", out var location);
            configuration.TryGetValue("URL", out var url);

            // SERVICE_NAME wins over URL: a service name is mapped to a URL by the translator,
            // otherwise URL is used as given, and when neither is a non-empty string an
            // ArgumentException is thrown.
            string gatewayUrl =
                !string.IsNullOrEmpty(serviceName as string) ?
                    _translator.UrlFromService(serviceName as string) : !string.IsNullOrEmpty(url as string) ?
                    url as string : throw new ArgumentException("Missing SERVICE_NAME and URL in WebView2 Tab Configuration");

            if (!string.IsNullOrEmpty(gatewayUrl))
            {
                // SERVICE_LOCATION, which may be null or not a string, is combined with the
                // gateway URL by the shared helper.
                _pendingNavigationUrl = Common.Utilities.BuildServiceUrl(gatewayUrl, location);
            }

            if (_pendingNavigationUrl != null)
            {
                // we align our navigation events with our webview2 ready event
                _webView.Dispatcher.InvokeAsync((Action)(() =>
                {
                    try
                    {
                        _webView.CoreWebView2.Navigate(_pendingNavigationUrl);
                    }
                    catch (Exception ex)
                    {
                        Log.Error("CoreWebView2 Tab Navigation failed", ex);
                    }
                }));
            }
        }

        public void RegisterFunction(string functionName, string namespaceName, JSAPIResultFunction function)
        {
            _bridge.RegisterFunction(functionName, namespaceName, function);
        }

        public void RegisterAsyncFunction(string functionName, string namespaceName, JSAPIFunction function)
        {
            _bridge.RegisterAsyncFunction(functionName, namespaceName, function);
        }

        public void RegisterEvent(string eventName, string namespaceName)
        {
            throw new Exception("not yet implemented");
        }

        public void ExecuteEvent(string eventName, string namespaceName, object payload)
        {
            throw new Exception("not yet implemented");
        }

        /// <summary>
        /// True only when the UseWebView2 registry setting under OiRemote\Settings is on (default
        /// false) and a runtime is present; the runtime probe is skipped when the setting is off.
        /// </summary>
        public static bool IsWebView2Enabled()
        {
            return RegistryHelper.GetRegistryBoolSetting(@"OiRemote\Settings", @"UseWebView2", false) && IsWebView2RuntimeAvailable();
        }

        private static bool IsWebView2RuntimeAvailable()
        {
            try
            {
                // The version string is discarded; only whether this call throws matters, and any
                // exception counts as no usable runtime.
                CoreWebView2Environment.GetAvailableBrowserVersionString();
                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }
        /// <summary>
        /// Patterns for the constructor's request filters: the first matches any subdomain, the
        /// second the bare host.
        /// </summary>
        private static readonly string[] BelreVoHostFilters = new[]
        {
            "https://*.portal.example/*",
            "https://portal.example/*",
        };

        /// <summary>
        /// Per-user folder under local application data, passed by the window as the WebView2 user
        /// data folder.
        /// </summary>
        public static String CacheFolderPath()
        {

            var localAppDataPath = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData);
            return Path.Combine(localAppDataPath, "ALVATECSidebar",
 @"WebView2Data");
        }

    }
}
