using BelreVo.Interop.BrowserMp.Ax;
using BelreVo.Platform.Browser.JavascriptRegistration;
using BelreVo.Platform.Browser.Settings;

namespace BelreVo.Platform.Browser
{
    /// <summary>
    /// The browser control of one browser window; it prints natively when the page has no print
    /// handler.
    /// </summary>
    public class BrowserAxHost : AxBrowserMp, PrintDelegate
    {
        public static BrowserAxHost Create(BrowserConfiguration config)
        {
            return new BrowserAxHost();
        }

        /// <summary>
        /// Loads the address, posting the data, with no extra headers.
        /// </summary>
        public void LoadUrl(string url, string postData)
        {
            LoadUrl(url, postData, string.Empty);
        }
    }

    /// <summary>
    /// Events reach the page's callbacks, in the window's namespace, unless its JavaScript API is
    /// disabled.
    /// </summary>
    public class BrowserEventExecutorFactory : EventExecutorFactory
    {
        private readonly BrowserAxHost browser;
        private readonly JSEventCallbackRegistry jsEventCallbackRegistry;

        public BrowserEventExecutorFactory(BrowserAxHost browser, JSEventCallbackRegistry jsEventCallbackRegistry)
        {
            this.browser = browser;
            this.jsEventCallbackRegistry = jsEventCallbackRegistry;
        }

        protected override NullEventExecutor GetNullEventExecutor()
        {
            return new NullEventExecutor();
        }

        protected override JSEventCallbackExecutor GetJSEventCallbackExecutor(EventExecutorOptions options)
        {
            return new JSEventCallbackExecutor(options.NamespaceName, jsEventCallbackRegistry, browser);
        }
    }

    public partial class BrowserWindow
    {
        /// <summary>
        /// The page's promise functions, properties and events are registered with this window's
        /// browser control.
        /// </summary>
        private void CreateJSRegistries()
        {
            jsPromiseRegistry = new JSAPIRegistryFactory(
                axBrowserFunctions.RegisterFunction,
                axBrowserFunctions.RegisterProperty,
                axBrowserFunctions.RegisterEvent,
                axBrowserFunctions.RegisterPublicFunction,
                axBrowserFunctions.RegisterPublicEvent,
                propertyManager).GetJSPromiseRegistry();
        }
    }
}
