using System;
using System.Collections.Generic;
using System.Windows;
using BelreVo.OiRemote.Common.ViewModels;
using BelreVo.OiRemote.Features.Models;
using BelreVo.OiRemote.HostContext.Models;
using BelreVo.OiRemote.PrimitiveHandlers.Factories;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.OiRemote.Shims.Interfaces;
using BelreVo.OiRemote.Windows.Services;
using BelreVo.Platform.Browser;
using BelreVo.TaskPane.Lib;
using BelreVo.Utilities.Atlas;
using BelreVo.Utilities.Office;
using Microsoft.Web.WebView2.Core;
using Microsoft.Web.WebView2.Wpf;

namespace BelreVo.TaskPane.Panes.OiRemote
{
    public partial class OiRemoteSidebarControl : HostableControl, ISidebarPaneStatusShim, IUnfilteredContextChangedHandler, IContextHandler, IContextChangedSubscriptionShim, IContextBroadcastHost
    {
        private readonly OiRemoteSidebarTabViewModel _viewModel;
        private readonly ContextBroadcastCoordinator _coordinator;
        private FrameworkElement _browserControl;

        /// <summary>
        /// Whether the pane manager is currently visible.
        /// </summary>
        bool ISidebarPaneStatusShim.SidebarVisible => Globals.PaneManager?.Visible ?? false;

        /// <summary>
        /// Whether this tab is currently the selected pane.
        /// </summary>
        bool ISidebarPaneStatusShim.PaneSelected => base.PaneSelected;

        /// <summary>
        /// Whether this pane is active.
        /// </summary>
        bool ISidebarPaneStatusShim.PaneActive => base.PaneActive;

        /// <summary>
        /// Whether this sidebar tab is currently visible.
        /// </summary>
        bool ISidebarPaneStatusShim.PaneTabVisible => PaneVisible;

        /// <summary>
        /// Whether the currently loaded feature has opted into context-changed broadcast.
        /// </summary>
        bool ISidebarPaneStatusShim.BroadcastSelectionChanged => _viewModel.BroadcastSelectionChanged;

        public override string ID { get; }

        public override string DisplayName { get; }

        public OiRemoteSidebarControl(FeatureDefinition featureDefinition)
        {
            InitializeComponent();

            ID = featureDefinition.Id;
            DisplayName = featureDefinition.UI.Title;
            _viewModel = new OiRemoteSidebarTabViewModel(featureDefinition, this, this);
            _coordinator = new ContextBroadcastCoordinator(this);

            Loaded += OiRemoteSidebarControl_OnLoaded;
            Dispatcher.ShutdownStarted += Dispatcher_ShutdownStarted;
            DataContext = _viewModel;
        }

        public override void OnPaneSelectedChanged()
        {
            base.OnPaneSelectedChanged();
            _coordinator.OnPaneSelectedChanged(PaneSelected);
        }

        private void TriggerContextUpdate()
        {
            Globals.ContextManager.AlertUnfilteredContextChanged(
                new IUnfilteredContextChangedHandler[] {this});
        }

        #region IContextBroadcastHost

        bool IContextBroadcastHost.BroadcastEnabled
        {
            get => _viewModel.BroadcastSelectionChanged;
            set => _viewModel.BroadcastSelectionChanged = value;
        }

        void IContextBroadcastHost.Register() => ((IContextHandler)this).Register(Globals.ContextManager);

        void IContextBroadcastHost.Unregister() => ((IContextHandler)this).Unregister(Globals.ContextManager);

        void IContextBroadcastHost.PushCurrentContext() => TriggerContextUpdate();

        #endregion

        #region IContextHandler

        void IContextHandler.Register(ContextManagerBase contextManager)
        {
            contextManager.RegisterContextHandler(this);
        }

        void IContextHandler.Unregister(ContextManagerBase contextManager)
        {
            contextManager.UnregisterContextHandler(this);
        }

        #endregion

        #region IContextChangedSubscriptionShim

        void IContextChangedSubscriptionShim.Enable() => _coordinator.Enable(PaneSelected);

        void IContextChangedSubscriptionShim.Disable() => _coordinator.Disable(PaneSelected);

        #endregion

        #region IUnfilteredContextChangedHandler

        void IUnfilteredContextChangedHandler.HandleUnfilteredContextChanged(ContextManagerBase contextManager, SelectionChangedEventArgs e)
        {
            _viewModel.FireSelectionChanged(_viewModel.BuildActiveSelectionPayload(e.SelectionInfo));
        }

        #endregion

        #region Load, Unload, and Shutdown events

        /// <summary>
        /// Creates the browser control the first time the sidebar is loaded
        /// and hands it to the view model for configuration.
        /// </summary>
        private async void OiRemoteSidebarControl_OnLoaded(object sender, RoutedEventArgs e)
        {
            try
            {
                if (_browserControl != null)
                {
                    return;
                }

                if (BelreVo.OiRemote.Common.Utilities.IsAppEnabledForWebView2(ID) && WebView2BrowserControlWrapper.IsWebView2Enabled())
                {
                    string folder = WebView2BrowserControlWrapper.CacheFolderPath();
                    WebView2 browser = new WebView2();
                    _browserControl = browser;
                    MainDockPanel.Children.Add(browser);

                    CoreWebView2Environment env = await CoreWebView2Environment.CreateAsync(null, folder, null).ConfigureAwait(true);
                    await browser.EnsureCoreWebView2Async(env).ConfigureAwait(true);

                    browser.CoreWebView2.NavigationCompleted += (o, e1) =>
                    {
                        try
                        {
                            MainDockPanel.Visibility = Visibility.Visible;
                            browser.InvalidateArrange();
                            _coordinator.OnBrowserLoadEnded();
                        }
                        catch (Exception ex)
                        {
                            Log.Error(ex.Message, ex);
                        }
                    };
                }
                else
                {
                    BrowserControl browserControl = new BrowserControl();
                    browserControl.LoadEnded += _ =>
                    {
                        try
                        {
                            MainDockPanel.Visibility = Visibility.Visible;
                            _coordinator.OnBrowserLoadEnded();
                        }
                        catch (Exception ex)
                        {
                            Log.Error(ex.Message, ex);
                        }
                    };
                    _browserControl = browserControl;

                    MainDockPanel.Children.Add(_browserControl);
                }

                _viewModel.ConfigureBrowserCommand.Execute(_browserControl);
            }
            catch (Exception ex)
            {
                Log.Error(ex.Message, ex);
            }
        }

        private void Dispatcher_ShutdownStarted(object sender, EventArgs e)
        {
            (_browserControl as IDisposable)?.Dispose();
        }

        #endregion
    }

    /// <summary>
    /// Drives the opt-in "broadcast context changes" mode for the sidebar.
    ///
    /// When the switch is on, the context handler is registered while the
    /// pane is selected and the current context is pushed on selection and
    /// after the browser finishes loading.  When the switch is off every
    /// method returns without touching the host.
    /// </summary>
    public sealed class ContextBroadcastCoordinator
    {
        private readonly IContextBroadcastHost _host;

        public ContextBroadcastCoordinator(IContextBroadcastHost host)
        {
            _host = host;
        }

        /// <summary>
        /// Called by OnPaneSelectedChanged.  Does nothing at all when the
        /// switch is off.
        /// </summary>
        public void OnPaneSelectedChanged(bool paneSelected)
        {
            if (!_host.BroadcastEnabled)
            {
                return;
            }

            if (paneSelected)
            {
                _host.Register();
                _host.PushCurrentContext();
            }
            else
            {
                _host.Unregister();
            }
        }

        /// <summary>
        /// Toggles the switch on, registering and pushing the current
        /// context immediately if the pane is already selected.  No-op if
        /// broadcast was already on.
        /// </summary>
        public void Enable(bool paneSelected)
        {
            if (_host.BroadcastEnabled)
            {
                return;
            }

            _host.BroadcastEnabled = true;

            if (paneSelected)
            {
                _host.Register();
                _host.PushCurrentContext();
            }
        }

        /// <summary>
        /// Toggles the switch off, unregistering immediately if the
        /// pane is currently selected.  No-op if broadcast was already
        /// off.
        /// </summary>
        public void Disable(bool paneSelected)
        {
            if (!_host.BroadcastEnabled)
            {
                return;
            }

            _host.BroadcastEnabled = false;

            if (paneSelected)
            {
                _host.Unregister();
            }
        }

        /// <summary>
        /// Pushes the current context once the browser has finished
        /// loading, if broadcast is on.
        /// </summary>
        public void OnBrowserLoadEnded()
        {
            if (!_host.BroadcastEnabled)
            {
                return;
            }

            _host.PushCurrentContext();
        }
    }

    /// <summary>
    /// The contract the broadcast coordinator needs: a settable flag plus
    /// the register/unregister/push operations.
    /// Implemented by <see cref="OiRemoteSidebarControl"/>.
    /// </summary>
    public interface IContextBroadcastHost
    {
        bool BroadcastEnabled { get; set; }

        void Register();

        void Unregister();

        void PushCurrentContext();
    }

    internal class OiRemoteSidebarTabViewModel : OiRemoteViewModel
    {
        private readonly IPrimitiveHandlersFactory _primitiveHandlersFactory;
        private readonly ISidebarPaneStatusShim _paneStatusShim;
        private readonly IContextChangedSubscriptionShim _contextChangedSubscriptionShim;

        internal OiRemoteSidebarTabViewModel(FeatureDefinition featureDefinition,
            ISidebarPaneStatusShim paneStatusShim,
            IContextChangedSubscriptionShim contextChangedSubscriptionShim,
            System.Windows.Input.ICommand configureBrowserCommand = null) : base(featureDefinition, configureBrowserCommand)
        {
            _primitiveHandlersFactory = PrimitiveHandlersFactory.Create(Globals.CoiDirector);
            _paneStatusShim = paneStatusShim ?? throw new ArgumentNullException(nameof(paneStatusShim));
            _contextChangedSubscriptionShim = contextChangedSubscriptionShim ?? throw new ArgumentNullException(nameof(contextChangedSubscriptionShim));
        }

        protected override IEnumerable<IPrimitiveHandler> CreatePrimitiveHandlers()
        {
            return _primitiveHandlersFactory.CreateSidebarPrimitiveHandlers(_paneStatusShim, _contextChangedSubscriptionShim);
        }

        /// <summary>
        /// The most recent selection passed to <see cref="BuildActiveSelectionPayload"/>.
        /// </summary>
        internal OfficeSelectionInfoBase ActiveSelection { get; private set; }

        /// <summary>
        /// Stores the selection and wraps it, with its type name, in an
        /// ActiveSelection payload.
        /// </summary>
        internal object BuildActiveSelectionPayload(OfficeSelectionInfoBase selectionInfo)
        {
            ActiveSelection = selectionInfo;
            return new ActiveSelection
            {
                SelectionType = selectionInfo?.Type.ToString() ?? "Unknown",
                Selection = ActiveSelection
            };
        }
    }
}

namespace BelreVo.TaskPane.Panes.OiRemote.Properties
{
    /// <summary>
    /// Provides typed access to localised resource strings.
    /// </summary>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "17.0.0.0")]
    [System.Diagnostics.DebuggerNonUserCodeAttribute()]
    public class Resources {
        private static System.Resources.ResourceManager resourceMan;
        private static System.Globalization.CultureInfo resourceCulture;

        internal Resources() {
        }

        /// <summary>
        /// Returns the cached ResourceManager instance used by this class.
        /// </summary>
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        public static System.Resources.ResourceManager ResourceManager {
            get {
                if (object.ReferenceEquals(resourceMan, null)) {
                    resourceMan = new System.Resources.ResourceManager("BelreVo.TaskPane.Panes.OiRemote.Properties.Resources", typeof(Resources).Assembly);
                }
                return resourceMan;
            }
        }

        /// <summary>
        /// Overrides the current thread's CurrentUICulture property for all
        /// resource lookups using this strongly typed resource class.
        /// </summary>
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        public static System.Globalization.CultureInfo Culture {
            get {
                return resourceCulture;
            }
            set {
                resourceCulture = value;
            }
        }
    }
}
