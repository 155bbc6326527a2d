/*
 * Hosts a feature's web page in a WPF window that allows only one open instance at a time. The
 * constructor sets title, icon, view model, size and id from the feature definition. On Loaded the
 * window creates either a WebView2 control or a BrowserControl and adds it to the dock panel. It
 * then passes the control to the view model's configure command, which registers primitives and
 * loads the page. The static Show hands the remembered instance to the helper; that instance is
 * cleared on close, and the browser is disposed on close and on dispatcher shutdown.
 */
using System;
using System.IO;
using System.Windows;
using BelreVo.Interop.CoiDirector;
using BelreVo.OiRemote.Common;
using BelreVo.OiRemote.Features.Models;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.OiRemote.Windows.Helpers;
using BelreVo.OiRemote.Windows.Interfaces;
using BelreVo.OiRemote.Windows.Services;
using BelreVo.OiRemote.Windows.ViewModels;
using BelreVo.Utilities.Atlas;
using Microsoft.Web.WebView2.Core;
using Microsoft.Web.WebView2.Wpf;
using BelreVo.Platform.Browser;
using System.Windows.Controls;
using BelreVo.BrowserUtilities.Services;

namespace BelreVo.OiRemote.Windows
{
    /// <summary>
    /// Interaction logic for OiRemoteWindow.xaml
    /// </summary>
    public partial class OiRemoteWindow : Window, IOiRemoteWindow
    {
        // Prevents us from opening multiple instances
        private static OiRemoteWindow OpenedWindow { get; set; }
        
        /// <summary>
        /// Owns the feature state and the configure-browser command; it is also the DataContext, so
        /// XAML bindings resolve against it.
        /// </summary>
        private readonly OiRemoteWindowViewModel _viewModel;

        /// <summary>
        /// Feature id, used on load to decide whether this feature may run in WebView2.
        /// </summary>
        private string Id { get; }

        /// <summary>
        /// A reference to the embedded browser control.
        /// </summary>
        private FrameworkElement _browserControl;

        public OiRemoteWindow(FeatureDefinition featureDefinition, IPrimitiveHandlersFactory primitiveHandlersFactory)
        {
            InitializeComponent();
            SetDefaultBelreVoIcon();

            Title = featureDefinition.UI.Title;
            // The view model gets this window as its IOiRemoteWindow, so SetWindowSize on the next
            // lines writes Width and Height straight onto this window.
            _viewModel = new OiRemoteWindowViewModel(this, primitiveHandlersFactory, featureDefinition);
            DataContext = _viewModel;
            _viewModel.SetWindowSize(featureDefinition.UI);
            Id = featureDefinition.Id;

            // Browser creation waits for Loaded, so the control is added to a window that is
            // already loaded.
            Loaded += OiRemoteWindowViewModel_OnLoaded;
            // Gives a second path to dispose the browser when the dispatcher shuts down, alongside
            // the one in OnClosed.
            Dispatcher.ShutdownStarted += Dispatcher_ShutdownStarted;
        }

        private void SetDefaultBelreVoIcon()
        {
            try
            {
                // The icon path is built under the program directory; any exception while building
                // the image is only logged, and the window keeps its default icon.
                Icon = new System.Windows.Media.Imaging.BitmapImage(new Uri(Path.Combine(FileLocations.ProgramDir,
                    "RalroMex/Common/Images/BelreVo.ico")));
            }
            catch (Exception ex)
            {
                Log.Error("Failed to set window icon", ex);
            }
        }

        /// <summary>
        /// Clearing OpenedWindow lets the next Show create a fresh window instead of bringing this
        /// closed one forward.
        /// </summary>
        protected override void OnClosed(EventArgs e)
        {
            base.OnClosed(e);

            // Dispose browser if it implements IDisposable
            if (_browserControl is IDisposable disposableObject)
            {
                disposableObject.Dispose();
            }

            // Clear out the opened window when closed
            OpenedWindow = null;
        }

        /// <summary>
        /// This is async void, so every exception is caught inside; one that escaped would go to
        /// the dispatcher, not to a caller. The early return keeps a repeated Loaded event from
        /// adding a second browser.
        /// </summary>
        private async void OiRemoteWindowViewModel_OnLoaded(object sender, RoutedEventArgs e)
        {
            try
            {
                // Assign window to the opened window
                OpenedWindow = this;

                // Browser was already invoked.  Dont' do anything.
                if (_browserControl != null)
                {
                    return;
                }

                // WebView2 needs the per-feature switch, the machine setting and an installed
                // runtime; if any is missing, BrowserControl is used instead.
                if (Common.Utilities.IsAppEnabledForWebView2(Id) && WebView2BrowserControlWrapper.IsWebView2Enabled())
                {
                    var webView = new WebView2();
                    // Assigned before the awaits, so a Loaded event raised while they run hits the
                    // early return instead of creating another control.
                    _browserControl = webView;
                    MainDockPanel.Children.Add(webView);

                    // A null browser folder selects the installed runtime; user data and cache go
                    // to the fixed folder from CacheFolderPath.
                    var environment = await CoreWebView2Environment.CreateAsync(null, WebView2BrowserControlWrapper.CacheFolderPath());
                    // CoreWebView2 is null until this completes, and the WebView2 wrapper's
                    // constructor reads it, so subscribing and configuring must follow this await.
                    await webView.EnsureCoreWebView2Async(environment);

                    webView.CoreWebView2.NavigationCompleted += delegate (object o, CoreWebView2NavigationCompletedEventArgs args)
                    {
                        try
                        {
                            // The panel becomes visible only after a navigation completes;
                            // InvalidateArrange asks for a new layout pass so the control sizes to
                            // the now visible panel.
                            MainDockPanel.Visibility = Visibility.Visible;
                            webView.InvalidateArrange();
                        }
                        catch (Exception ex)
                        {
                            Log.Error(ex.Message, ex);
                        }
                    };
                }
                else
                {
                    // Create and configure brower control
                    var browserControl = new BrowserControl();
                    // The same reveal for BrowserControl, triggered by its LoadEnded event; the
                    // int argument is ignored.
                    browserControl.LoadEnded += (int _) =>
                    {
                        try
                        {   
                            MainDockPanel.Visibility = Visibility.Visible;
                        }
                        catch (Exception ex)
                        {
                            Log.Error(ex.Message, ex);
                        }
                    };
                    _browserControl = browserControl;
                    MainDockPanel.Children.Add(_browserControl);
                }

                // Finish configuring the browser control with the view model.  This will set the inital settings for the
                // configuration.  That includes all the JavaScript registered primitives, as well as the window state
                // or url that should be loaded.
                _viewModel.ConfigureBrowserCommand.Execute(_browserControl);
            }
            catch (Exception ex)
            {
                Log.Error(ex.Message, ex);
            }
        }

        /// <summary>
        /// An open window is brought to the front; otherwise a window is created, or the one passed
        /// in is used, and shown.
        /// </summary>
        public static void Show(FeatureDefinition featureDefinition, Action<string> logAction,
            ICoiDirectorInternal coiDirector, IOiRemoteWindow featureWindow = null)
        {
            OiRemoteWindowHelper.ShowWindow(OpenedWindow, featureDefinition, logAction, coiDirector, featureWindow);

        }

        /// <summary>
        /// If both this and OnClosed run, Dispose is reached twice, which IDisposable allows.
        /// </summary>
        private void Dispatcher_ShutdownStarted(object sender, EventArgs e)
        {
            // Dispose browser if it implements IDisposable
            if (_browserControl is IDisposable disposableObject)
            {
                disposableObject.Dispose();
            }
        }
    }
}
