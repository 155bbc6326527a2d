using System;
using BelreVo.Platform.Browser;
using BelreVo.Interop.DataService;
using BelreVo.Utilities.Atlas;
using BelreVo.Utilities.Office.OfficeBrowserControlWrapper;
using BelreVo.BralaFen.CoiHook.Properties;

namespace BelreVo.BralaFen.CoiHook
{
    /// <summary>
    /// To be used by AutocompleteWindow only. This class provides following capabilities.
    /// 1. Load the autocomplete web-app.
    /// 2. Expose events and properties to communicate the loading state of the app.
    /// </summary>
    public sealed class WebAppLoader : IWebAppLoader
    {
        /// <summary>
        /// Wrapper for interacting with the BrowserControl for loading the web-app.
        /// </summary>
        private readonly IOfficeBrowserControlWrapper _browserControl;

        /// <summary>
        /// Windows can be created on startup in case auto-colorization is enabled.
        /// To load the app faster, we won't create the progress meter window while loading on startup.
        /// The state of the window though needs to be tracked for operations such as closing it.
        /// This flag is used for that purpose.
        /// </summary>
        private bool _loadingOnStartup;
        private readonly IProgressMeterHelper _progressMeterHelper;
        private readonly IServiceBroker _serviceBroker;
        /// <summary>
        /// Reported as the status when the failure happens before the browser gives an HTTP status.
        /// </summary>
        private const int DummyHttpStatusCode = 0;

        /// <summary>
        /// Since loading happens on an asynchronous task, the callback from the user clicking cancel
        /// can come in before we get the one from the app loading. Use the following to indicate the
        /// first one to come in.
        /// </summary>
        private bool _gotCalledBack = false;

        public event EventHandler WebAppLoadCancelled;
        
        public event EventHandler<int> WebAppLoadFailed;

        /// <summary>
        /// True only after a load that ended with status 200; a failed or cancelled load returns to
        /// NotLoaded, so a later call retries.
        /// </summary>
        public bool HasAppLoaded => _urlLoadState == UrlLoadState.Loaded;

        private enum UrlLoadState
        {
            NotLoaded = 0,
            Loading = 1,
            Loaded = 2
        }

        private UrlLoadState _urlLoadState;

        public WebAppLoader(IOfficeBrowserControlWrapper browserControl) : this(browserControl, 
            new ProgressMeterHelper(), new ServiceBrokerClass())
        {
        }

        private readonly object _callbackLock = new object();

        /// <summary>
        /// Internal - Used for dependency injection in unit-tests.
        /// </summary>
        /// <param name="browserControl">Wrapper for Browser Control</param>
        /// <param name="progressMeterHelper">Provides interaction with desktop's progress meter</param>
        /// <param name="serviceBroker">Provides interaction with desktop's service broker</param>
        internal WebAppLoader(IOfficeBrowserControlWrapper browserControl, IProgressMeterHelper progressMeterHelper,
            IServiceBroker serviceBroker)
        {
            _browserControl = browserControl;
            _progressMeterHelper = progressMeterHelper;
            _serviceBroker = serviceBroker;
            // Handlers are subscribed once here and removed in Dispose.
            _browserControl.LoadEnded += BrowserControlOnLoadEnded;
            _progressMeterHelper.Canceled += HandleCancelation;
        }

        public void LoadUrlIfRequired(bool isThisOnStartup)
        {
            try
            {
                // A call while a load is in progress or finished does nothing, so the progress
                // meter is never shown twice.
                if (_urlLoadState == UrlLoadState.Loaded || _urlLoadState == UrlLoadState.Loading)
                {
                    // we don't want to show the progress-meter more than once.
                    return;
                }
                _urlLoadState = UrlLoadState.Loading;
                // Reset so this load's completion or cancellation is the one that gets handled.
                _gotCalledBack = false;
                _loadingOnStartup = isThisOnStartup;
                // LoadUrl and Show run under the callback lock, so a fast LoadEnded or cancel
                // waits until the meter is shown before it can close it.
                lock (_callbackLock)
                {
                    _browserControl.LoadUrl(GetAppUrl(), "", "");
                    if (!isThisOnStartup)
                    {
                        _progressMeterHelper.Show();
                    }
                }
            }
            catch (Exception e)
            {
                // Reset to NotLoaded so that the next call can retry the load.
                _urlLoadState = UrlLoadState.NotLoaded;
                Log.Error($"Exception caught trying to load the web-app. Service name: '{Constants.LimaServiceNameForWebApp}'.", e);
                RaiseLoadFailedEvent();
            }
        }

        private string GetAppUrl()
        {
            var url = _serviceBroker.Url(Constants.LimaServiceNameForWebApp);
            if (string.IsNullOrEmpty(url))
            { 
                throw new UrlFetchException(
                    $"ServiceBroker did not return a url for the '{Constants.LimaServiceNameForWebApp}' service");
            }
            return url;
        }

        private void HandleCancelation(object sender, EventArgs e)
        {   
            try
            {
                // Whichever of cancel and load-end arrives first wins; the later one returns
                // without acting.
                lock (_callbackLock)
                {
                    if (_gotCalledBack)
                    {
                        return;
                    }
                    _gotCalledBack = true;
                }

                _browserControl.StopLoadingUrl();
            }
            catch (Exception ex)
            {
                Log.Error("Exception caught handling cancellation callback from progress-meter", ex);
            }
            // Cancellation always resets the state and raises the event, even when StopLoadingUrl
            // throws.
            _urlLoadState = UrlLoadState.NotLoaded;
            CloseProgressMeter();
            RaiseLoadCancelledEvent();
        }

        private void BrowserControlOnLoadEnded(int status)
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

                CloseProgressMeter();
                // Only an exact 200 counts as loaded; any other status, including redirects, is a
                // failure.
                if (200 != status)
                {
                    _urlLoadState = UrlLoadState.NotLoaded;
                    RaiseLoadFailedEvent(status);
                }
                else
                {
                    _urlLoadState = UrlLoadState.Loaded;
                }
            }
            catch (Exception ex)
            {
                Log.Error("Exception caught handling OnLoadEnded callback from the browser", ex);
            }
        }

        private void CloseProgressMeter()
        {
            try
            {
                // No meter was shown for a startup load, so there is nothing to close.
                if (_loadingOnStartup)
                {
                    return;
                }
                _progressMeterHelper.Close();
            }
            catch (Exception e)
            {
                Log.Error($"Exception caught trying to close progress-meter via {nameof(_progressMeterHelper)}", e);
            }
        }

        private void RaiseLoadFailedEvent(int status = DummyHttpStatusCode)
        {
            try
            {
                // Exceptions from handlers are logged so that they cannot break the loader's own
                // state changes.
                WebAppLoadFailed?.Invoke(this, status);
            }
            catch (Exception e)
            {
                Log.Error($"Exception thrown from a handler for the {nameof(WebAppLoadFailed)} event.", e);
            }
        }

        private void RaiseLoadCancelledEvent()
        {
            try
            {
                WebAppLoadCancelled?.Invoke(this, EventArgs.Empty);
            }
            catch (Exception e)
            {
                Log.Error($"Exception thrown from a handler for the {nameof(WebAppLoadCancelled)} event.", e);
            }
        }

        public void Dispose()
        {
            if (_browserControl != null)
            {
                _browserControl.LoadEnded -= BrowserControlOnLoadEnded;
                _browserControl.Dispose();
            }

            if (_progressMeterHelper != null) 
            {
                _progressMeterHelper.Canceled -= HandleCancelation;
            }
        }
    }
}
