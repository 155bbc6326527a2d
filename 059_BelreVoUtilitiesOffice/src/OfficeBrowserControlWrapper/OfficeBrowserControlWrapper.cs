/*
 * Thin wrapper around a BrowserControl that loads and stops URLs, registers JavaScript functions
 * and events, and looks up JavaScript callbacks. It passes LoadEnded and Closed subscriptions
 * straight to the inner control. The constructors prepare the control differently. The
 * read-only-dictionary one copies the state, loads settings from it and turns off secure
 * whitelisting. The mutable-dictionary one keeps the caller's dictionary and restores the control
 * through LoadFromAppState. Dispose clears the promise and callback registries, each inside its
 * own try/catch, before disposing the control.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using BelreVo.Interop.Browser;
using BelreVo.Interop.BrowserMp.Ax;
using BelreVo.Platform.Browser;
using BelreVo.Platform.Browser.Settings;
namespace BelreVo.Utilities.Office.OfficeBrowserControlWrapper
{
    public sealed class OfficeBrowserControlWrapper : IOfficeBrowserControlWrapper, IDisposable
    {
        private readonly BrowserControl _browserControl;
        private readonly Dictionary<string, object> _browserState;

        /// <summary>
        /// The state is copied into a private dictionary, so later changes to the caller's
        /// collection are not seen here.
        /// </summary>
        public OfficeBrowserControlWrapper(BrowserControl browserControl, IReadOnlyDictionary<string, object> browserState)
        {
            _browserControl = browserControl;
            _browserState = browserState.ToDictionary(x => x.Key, x => x.Value);
            InitializeBrowserControl();
        }

        /// <summary>
        /// A Dictionary argument binds to this overload, not the read-only one, because it is the
        /// more specific type. The caller's dictionary itself is kept, and InitializeBrowserControl
        /// is not called on this path.
        /// </summary>
        public OfficeBrowserControlWrapper(BrowserControl browserControl, Dictionary<string, object> browserState)
        {
            _browserControl = browserControl;
            _browserState = browserState;
            _browserControl.LoadFromAppState(_browserState);
        }

        private void InitializeBrowserControl()
        {
            // The same state dictionary feeds the configuration, the state decorator and the
            // custom configuration.
            var config = new BrowserConfiguration(_browserState);

            try
            {
                _browserControl.LoadSettings(config, new CombinedBrowserStateDecorator(_browserState), new CustomConfiguration(_browserState));
            }
            catch (Exception ex)
            {
                // The original exception is joined into the message text rather than passed as
                // InnerException.
                throw new ApplicationException("Unable to initialize Browser Control" + ex);
            }

            // Allow linkouts to all domains.
            ((AxBrowserMp)_browserControl.BrowserWindow.browser).DisableSecureWhitelisting(true);
        }

        /// <summary>
        /// Returns the inner browser control.
        /// </summary>
        public BrowserControl UserControl => _browserControl;

        public void LoadUrl(string url, string postData = "", string headers = "")
        {
            _browserControl.LoadUrl(url, postData, headers);
        }

        public void StopLoadingUrl()
        {
            _browserControl.BrowserWindow.Stop();
        }

        public void RegisterJsFunction(string functionName, string namespaceName, Action<Array> callback)
        {
            _browserControl.BrowserWindow.jsPromiseRegistry.RegisterFunction(functionName, namespaceName, callback);
        }

        public void RegisterJsEvent(string functionName, string namespaceName)
        {
            _browserControl.BrowserWindow.jsPromiseRegistry.RegisterEvent(functionName, namespaceName);
        }

        /// <summary>
        /// When nothing is registered under this name and namespace, this throws
        /// InvalidJsCallbackException rather than returning null; the message names only the
        /// function.
        /// </summary>
        public IJavaScriptFunction GetJsMethod(string functionName, string namespaceName)
        {
            var jsFunction = _browserControl.BrowserWindow.jsEventCallbackRegistry.Get(functionName, namespaceName);

            return jsFunction ?? throw new InvalidJsCallbackException(
                       $"JavaScript method not found: {functionName}.");
        }

        /// <summary>
        /// Handlers are stored on the inner control, so removing one needs the same delegate
        /// instance that was added.
        /// </summary>
        public event BrowserControl.LoadEndedHandler LoadEnded
        {
            add => _browserControl.LoadEnded += value;
            remove => _browserControl.LoadEnded -= value;
        }

        public event EventHandler Closed
        {
            add => _browserControl.Closed += value;
            remove => _browserControl.Closed -= value;
        }

        /// <summary>
        /// Each registry is cleared in its own try, so a failure in the first does not skip the
        /// second or the control's disposal.
        /// </summary>
        public void Dispose()
        {
            try
            {
                _browserControl?.BrowserWindow.jsPromiseRegistry.Reset();
            }
            catch(Exception ex)
            {
                OfficeLogger.Error("There was an error while trying to reset the JavaScript promise registry in " +
                                     "the browser control window during dispose", ex);
            }

            try
            {
                _browserControl?.BrowserWindow.jsEventCallbackRegistry.Clear();
            }
            catch(Exception ex)
            {
                OfficeLogger.Error("There was an error while trying to clear the JavaScript callback registry in " +
                                     "the browser control window during dispose", ex);
            }

            // The control's own Dispose is outside any try, so its exceptions reach the caller.
            _browserControl?.Dispose();
        }
    }
}
