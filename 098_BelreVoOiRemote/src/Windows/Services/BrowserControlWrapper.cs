/*
 * Adapts a BrowserControl to IBrowserControlWrapper, so callers configure and script it through an
 * interface that tests can replace. Settings go to the control in one LoadSettings call. Function
 * and event registrations go to its window's promise registry. ExecuteEvent looks up the
 * JavaScript callback registered for an event, serializes the payload and runs the callback
 * asynchronously.
 */
using System;
using System.Collections.Generic;
using BelreVo.Interop.Browser;
using BelreVo.OiRemote.PrimitiveHandlers.Helpers;
using BelreVo.OiRemote.Windows.Interfaces;
using BelreVo.Platform.Browser;
using BelreVo.Platform.Browser.JavascriptRegistration;
using BelreVo.Platform.Browser.Settings;
using BelreVo.Utilities.Atlas;

namespace BelreVo.OiRemote.Windows.Services
{
    /// <summary>
    /// Contains embedded browser control functionality to allow for testing.
    /// </summary>
    public class BrowserControlWrapper : IBrowserControlWrapper
    {
        private readonly BrowserControl _browserControl;

        /// <summary>
        /// There is no null check, so a null control fails only at the first method call.
        /// </summary>
        public BrowserControlWrapper(BrowserControl browserControl)
        {
            _browserControl = browserControl;
        }

        /// <summary>
        /// One configuration dictionary feeds the three settings objects; the fourth argument is
        /// passed as null.
        /// </summary>
        public void LoadSettings(IDictionary<string, object> configuration)
        {

            // Load the configuration into the browser.  Provide a default tool tip text, and create empty popup
            // features (current implementation does nothing with this).
            _browserControl.LoadSettings(new BrowserConfiguration(configuration),
                new CombinedBrowserStateDecorator(configuration),
                new CustomConfiguration(configuration), null);
        }

        public void RegisterAsyncFunction(string functionName, string namespaceName, JSAPIFunction function)
        {
            _browserControl.BrowserWindow.jsPromiseRegistry.RegisterAsyncFunction(functionName, namespaceName, function);
        }

        public void RegisterFunction(string functionName, string namespaceName, JSAPIResultFunction function)
        {
            _browserControl.BrowserWindow.jsPromiseRegistry.RegisterFunction(functionName, namespaceName, function);
        }

        public void RegisterEvent(string eventName, string namespaceName)
        {
            _browserControl.BrowserWindow.jsPromiseRegistry.RegisterEvent(eventName, namespaceName);
        }

        public void ExecuteEvent(string eventName, string namespaceName, object payload)
        {
            try
            {
                // Events are keyed by name plus namespace, matching RegisterEvent; a null callback
                // from the lookup makes the call a no-op through the ?. below.
                var eventCallBack = _browserControl.BrowserWindow.jsEventCallbackRegistry.Get(eventName, namespaceName);
                var serializedResult = PrimitivesResultHelper.SerializeResult(payload);
                // The serialized payload is passed as the only element of the argument array.
                eventCallBack?.AsyncExecute(new[] { serializedResult });
            }
            catch (Exception ex)
            {
                // Exceptions thrown during lookup, serialization or the start of execution are
                // logged and swallowed, so ExecuteEvent does not throw to its caller.
                Log.Error(ex);
            }
        }
    }
}
