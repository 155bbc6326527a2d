/*
 * Base view model that prepares a browser control for one feature and then pushes selection
 * changes to it. The configure command accepts a wrapper, a BrowserControl or a WebView2. It
 * builds a settings dictionary from shared defaults plus the feature's service and loads it. For
 * services that are not web URLs, it also registers the subclass's primitive handlers and the
 * selection event. The wrapper is stored only after this succeeds, so FireSelectionChanged does
 * nothing until the command has run with a recognised control and BroadcastSelectionChanged is
 * true.
 */
using System;
using System.Collections.Generic;
using System.Windows.Input;
using BelreVo.OiRemote.Features.Models;
using BelreVo.OiRemote.Features.Services;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.OiRemote.Windows.Extensions;
using BelreVo.OiRemote.Windows.Interfaces;
using BelreVo.OiRemote.Windows.Services;
using BelreVo.Platform.Browser;
using BelreVo.Utilities.Atlas;
using Microsoft.Web.WebView2.Wpf;

namespace BelreVo.OiRemote.Common.ViewModels
{
    public abstract class OiRemoteViewModel : ViewModelBase
    {
        /// <summary>
        /// These are shared defaults. CreateBrowserAppState copies them on each call, so
        /// service-specific keys never land in this static dictionary.
        /// </summary>
        private static IDictionary<string, object> BaseBrowserControlConfiguration { get; } = new Dictionary<string, object>
        {
            { "HIDE_STATUS_BAR", true },
            { "TOOLBAR", "" },
            { "APP_LOG_STAMP", "OiRemoteWindow" },
            { "AUTHENTICATION_METHOD", "otp" },
            { "SHARE_COMPONENT_ARGS_WITH_POPUPS", true },
            { "MULTI_PROCESS_MODE", true }
        };

        /// <summary>
        /// This stays null until ConfigureBrowser succeeds. FireSelectionChanged's null-conditional
        /// call skips sending before then.
        /// </summary>
        private IBrowserControlWrapper _browserControlWrapper;
        private const string SelectionChangedEvent = "selectionChanged";

        private readonly FeatureDefinition _featureDefinition;

        protected OiRemoteViewModel(FeatureDefinition featureDefinition, ICommand configureBrowserCommand = null)
        {
            _featureDefinition = featureDefinition ?? throw new ArgumentNullException(nameof(featureDefinition));
            BroadcastSelectionChanged = false;

            // A supplied command replaces ConfigureBrowser. In that case this class never stores a
            // wrapper and FireSelectionChanged sends nothing.
            ConfigureBrowserCommand = configureBrowserCommand ?? new RelayCommand(ConfigureBrowser);
        }

        public bool BroadcastSelectionChanged { get; set; }

        public ICommand ConfigureBrowserCommand { get; }

        /// <summary>
        /// Starts from the shared defaults and adds keys by service type. For example, MercuryChat
        /// adds SERVICE_NAME "oi-remote-iframe-my" and SERVICE_LOCATION "/mercury-chat". A Lima
        /// service with no path, such as InsertTombstones, stores SERVICE_LOCATION as null. A
        /// missing name or BaseUrl is logged and only the defaults are returned. Any other service
        /// type throws NotSupportedException.
        /// </summary>
        internal static Dictionary<string, object> CreateBrowserAppState(FeatureDefinition feature)
        {
            var configuration = new Dictionary<string, object>(BaseBrowserControlConfiguration);

            if (feature.Service is LimaServiceType limaServiceType)
            {
                if (!string.IsNullOrEmpty(limaServiceType.ServiceName))
                {
                    configuration["SERVICE_NAME"] = limaServiceType.ServiceName;
                    configuration["SERVICE_LOCATION"] = limaServiceType.ServicePath;
                }
                else
                {
                    Log.Error($"OI remote browser control feature has no location.");
                }
            }
            else if (feature.Service is WebUrlServiceType webUrlServiceType)
            {
                if (!string.IsNullOrEmpty(webUrlServiceType.BaseUrl))
                {
                    configuration["URL"] = webUrlServiceType.BaseUrl;
                    configuration["SERVICE_LOCATION"] = webUrlServiceType.Path;
                }
                else
                {
                    Log.Error($"OI remote browser control feature has no BaseUrl, featureId={feature.Id}.");
                }
            }
            else
            {
                throw new NotSupportedException($"Service type {feature.Service.Type} is not supported.");
            }

            return configuration;
        }

        private void ConfigureBrowser(object obj)
        {
            if (!TryExtractBrowserWrapper(obj, out var browserControlWrapper))
                return;

            var configuration = CreateBrowserAppState(_featureDefinition);
            browserControlWrapper.LoadSettings(configuration);

            // Web URL services get settings only, with no primitive handlers and no selection
            // event registration.
            if (!(_featureDefinition.Service is WebUrlServiceType))
            {
                var primitiveHandlers = CreatePrimitiveHandlers();
                browserControlWrapper.RegisterPrimitiveHandlers(primitiveHandlers);
                browserControlWrapper.RegisterEvent(SelectionChangedEvent, "fdsOiRemotePrimitives");
            }
            _browserControlWrapper = browserControlWrapper;
        }

        /// <summary>
        /// Cases are checked in order: an existing wrapper is used as it is, and raw controls get a
        /// new wrapper. Anything else, including null, returns false and ConfigureBrowser stops
        /// there.
        /// </summary>
        private static bool TryExtractBrowserWrapper(object obj, out IBrowserControlWrapper browserControlWrapper)
        {
            switch (obj)
            {
                case IBrowserControlWrapper wrapper:
                    browserControlWrapper = wrapper;
                    return true;

                case BrowserControl browserControl:
                    browserControlWrapper = new BrowserControlWrapper(browserControl);
                    return true;

                case WebView2 webView2:
                    browserControlWrapper = new WebView2BrowserControlWrapper(webView2);
                    return true;
            }

            browserControlWrapper = null;
            return false;
        }

        protected abstract IEnumerable<IPrimitiveHandler> CreatePrimitiveHandlers();

        public void FireSelectionChanged(object selectionChangePayload)
        {
            if (BroadcastSelectionChanged)
            {
                _browserControlWrapper?.ExecuteEvent(SelectionChangedEvent, "fdsOiRemotePrimitives", selectionChangePayload);
            }
        }
    }
}
