using BrataRex.Pitchly.Interfaces;
using BelreVo.Platform.Browser;
using BelreVo.Platform.Browser.JavascriptRegistration;
using BelreVo.Platform.Browser.Settings;
using System;
using System.Collections.Generic;

namespace BrataRex.Pitchly.Services
{
    /// <summary>
    /// Wrapper for browser control to serve a backup purpose for testing.
    /// </summary>
    public class BrowserControlWrapper : IBrowserControlWrapper
    {
        private readonly BrowserControl _browserControl;

        /// <summary>
        /// <inheritdoc cref="BrowserControlWrapper"/>
        /// </summary>
        /// <param name="browserControl">The <see cref="BrowserControl"/> from which we want to wrap ourselves around.</param>
        public BrowserControlWrapper(BrowserControl browserControl)
        {
            _browserControl = browserControl;
        }

        /// <summary>
        /// <inheritdoc cref="IBrowserControlWrapper.LoadSettings(IDictionary{string, object})"/>
        /// </summary>
        public void LoadSettings(IDictionary<string, object> configuration)
        {
            // The same dictionary feeds all three setting objects that the control takes.
            _browserControl.LoadSettings(new BrowserConfiguration(configuration),
                new CombinedBrowserStateDecorator(configuration),
                new CustomConfiguration(configuration));
        }

        /// <summary>
        /// <inheritdoc cref="IBrowserControlWrapper.LoadUrl(string)"/>
        /// </summary>
        public void LoadUrl(string url)
        {
            // The two extra arguments are always passed as empty strings.
            _browserControl.LoadUrl(url, "", "");
        }

        /// <summary>
        /// <inheritdoc cref="IBrowserControlWrapper.RegisterJsFunction(string, string, BelreVo.Platform.Browser.JavascriptRegistration.JSAPIResultFunction)"/>
        /// </summary>
        public void RegisterJsFunction(string functionName, string namespaceName, JSAPIResultFunction function)
        {
            _browserControl.BrowserWindow.jsPromiseRegistry.RegisterFunction(functionName, namespaceName, function);
        }

        /// <summary>
        /// <inheritdoc cref="IBrowserControlWrapper.RegisterJsEvent(string, string)"/>
        /// </summary>
        public void RegisterJsEvent(string eventName, string namespaceName)
        {
            _browserControl.BrowserWindow.jsPromiseRegistry.RegisterEvent(eventName, namespaceName);
        }

        /// <summary>
        /// <inheritdoc cref="IBrowserControlWrapper.ExecuteJsEvent(string, string, System.Array)"/>
        /// </summary>
        public void ExecuteJsEvent(string eventName, string namespaceName, Array args)
        {
            // Get is called without a check. If the event was not registered through
            // RegisterJsEvent first, this call depends on what Get returns for an unknown name,
            // and SendSlideSize catches whatever is thrown.
            _browserControl.BrowserWindow.jsEventCallbackRegistry.Get(eventName, namespaceName).Execute(args);
        }
    }
}
