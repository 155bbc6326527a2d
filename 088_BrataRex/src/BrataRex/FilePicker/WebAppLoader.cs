/*
 * Navigates a browser control to the picker URL and tracks whether that load succeeded.
 * NavigateUrlOnLoad builds the URL from the service broker and starts loading.
 * BrowserControlOnLoadEnded then settles the state from the HTTP status of the first LoadEnded
 * callback after that navigation. Every failure path resets the state to NotLoaded so that a later
 * call can retry, and raises WebAppLoadFailed.
 */
using BelreVo.Interop.DataService;
using BelreVo.Utilities.Office.OfficeBrowserControlWrapper;
using System;
using System.Net;
using EvtaTra.Utilities;

namespace BrataRex.FilePicker
{
    /// <summary>
    /// Checks if app is loaded for a particular service or not. Raises a warning if not.
    /// </summary>
    public sealed class WebAppLoader : IWebAppLoader, IDisposable
    {
        private readonly IOfficeBrowserControlWrapper _browserControl;
        private readonly IServiceBroker _serviceBroker;

        /// <summary>
        /// NotLoaded is the starting state and the state after any failure; only in this state does
        /// NavigateUrlOnLoad start a navigation.
        /// </summary>
        private enum UrlLoadState { NotLoaded, Loading, Loaded }

        // this is to avoid race conditions in the (unlikely) cases where OnLoadEnded is called more than once
        private readonly object _callbackLock = new object();
        /// <summary>
        /// Passed with WebAppLoadFailed when the failure is not an HTTP response, such as an
        /// exception while building or loading the URL.
        /// </summary>
        const int DummyHttpStatusCode = 0;
        /// <summary>
        /// Reset before each navigation, so only the first LoadEnded after it is acted on.
        /// </summary>
        private bool _gotCalledBack;
        private UrlLoadState _urlLoadState;

        /// <summary>
        /// Fired when the web app fails to load for any reason
        /// </summary>
        public event EventHandler<int> WebAppLoadFailed;

        /// <summary>
        /// True if the app has been loaded.
        /// </summary>
        public bool HasAppLoaded => _urlLoadState == UrlLoadState.Loaded;

        /// <summary>
        /// Initializes a new instance of the <see cref="WebAppLoader"/> class.
        /// </summary>
        /// <param name="browserControl">BrowserControl to load the app.</param>
        public WebAppLoader(IOfficeBrowserControlWrapper browserControl) :
            this(browserControl, new ServiceBroker()) //Constructor Chaining to mock ServiceBroker Class
        {
        }

        /// <summary>
        /// Subscribes to LoadEnded for the whole lifetime of the instance; Dispose removes the
        /// handler.
        /// </summary>
        internal WebAppLoader(IOfficeBrowserControlWrapper browserControl, IServiceBroker serviceBroker)
        {
            _browserControl =
                browserControl ?? throw new ArgumentNullException(nameof(browserControl));

            _serviceBroker =
                serviceBroker ?? throw new ArgumentNullException(nameof(serviceBroker));

            _browserControl.LoadEnded += BrowserControlOnLoadEnded;
        }

        public void NavigateUrlOnLoad()
        {
            try
            {
                // Repeated calls while a load is pending or finished do nothing.
                if (_urlLoadState == UrlLoadState.Loaded || _urlLoadState == UrlLoadState.Loading)
                {
                    return;
                }

                _urlLoadState = UrlLoadState.Loading;
                _gotCalledBack = false;
                // The lock is held during LoadUrl. A LoadEnded on another thread waits until
                // LoadUrl returns, while one raised on this same thread re-enters the lock and
                // proceeds.
                lock (_callbackLock)
                {
                    var url = GetAppUrl();
                    Logger.LogDebug($"Loading URL: '{url}'");
                    _browserControl.LoadUrl(url);
                }
            }
            catch (Exception ex)
            {
                // Reached when GetAppUrl throws UrlFetchException or LoadUrl throws; the failure
                // event then carries status 0.
                _urlLoadState = UrlLoadState.NotLoaded;
                Logger.LogError($"Exception caught trying to load the web-app. Service Name: {FilePickerConstants.LimaWebAppServiceName}", ex);
                RaiseLoadFailedEvent();
            }
        }

        private void BrowserControlOnLoadEnded(int httpStatusCode)
        {
            try
            {
                lock (_callbackLock)
                {
                    if (_gotCalledBack)
                    {
                        return;
                    }

                    _gotCalledBack = true;
                }
                // Only exactly 200 counts as loaded; for example 304 is reported as a failure
                // carrying 304.
                if ((int)HttpStatusCode.OK != httpStatusCode)
                {
                    _urlLoadState = UrlLoadState.NotLoaded;
                    RaiseLoadFailedEvent(httpStatusCode);
                }
                else
                {
                    _urlLoadState = UrlLoadState.Loaded;
                }
            }
            catch (Exception e)
            {
                // Exceptions are logged and not rethrown, because this runs inside the browser
                // control's event.
                Logger.LogError("Exception caught handling OnLoadEnded callback from the browser", e);
            }
        }

        private string GetAppUrl()
        {
            var baseUrl = _serviceBroker.Url(FilePickerConstants.LimaWebAppServiceName);

            //FP-45202 [Browser Component] Error loading URL when ServiceBroker.Url() value does not end with '/'
            if (string.IsNullOrEmpty(baseUrl))
            {
                throw new UrlFetchException($"ServiceBroker did not return a url for the {FilePickerConstants.LimaWebAppServiceName} service");
            }

            return baseUrl.TrimEnd('/') + "/" + FilePickerConstants.LimaPath.TrimStart('/');
        }

        private void RaiseLoadFailedEvent(int httpStatusCode = DummyHttpStatusCode)
        {
            try
            {
                // Exceptions from subscribers are logged here, so they never reach the caller's
                // catch or the browser event.
                WebAppLoadFailed?.Invoke(this, httpStatusCode);
            }
            catch (Exception e)
            {
                Logger.LogError("Exception thrown from a handler for the WebAppLoadFailed event.", e);
            }
        }

        public void Dispose()
        {
            // Detaches the handler so the browser control no longer calls back into this instance.
            _browserControl.LoadEnded -= BrowserControlOnLoadEnded;
        }
    }

    public class InvalidBrowserDataException : Exception
    {
        public InvalidBrowserDataException(string message) : base(message) { }
    }

    public class InvalidDataTypeException : Exception
    {
        public InvalidDataTypeException(string message) : base(message) { }
        public InvalidDataTypeException(string message, Exception inner) : base(message, inner) { }
    }

    public class UrlFetchException : Exception
    {
        /// <summary>
        /// Thrown by GetAppUrl when the broker returns null or an empty string for the service.
        /// </summary>
        public UrlFetchException(string message) : base(message) { }
    }
}
