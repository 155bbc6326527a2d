using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Interop;
using System.Windows.Threading;
using EvtaTra.Utilities;
using DMUtilities;
using BelreVo.Interop.DataService;
using BelreVo.SDM.Lib.Models;
using BelreVo.SDM.Lib.Utilities;
using BelreVo.SDM.WPF.Controls.General;
using BelreVo.SDM.WPF.KeyHandlers;
using BelreVo.SDM.WPF.Model.ViewModels;
using BelreVo.SDM.WPF.Model.General;
using BelreVo.SDM.WPF.Model.Interface;
using BelreVo.SDM.WPF.Utilities;
using BelreVo.SDM.WPF.ViewModels.Specialized;
using SDMUtilities.Models;
using SDMUtilities.Utilities;
using Path = System.Windows.Shapes.Path;

namespace BelreVo.SDM.WPF
{
    /// <summary>
    /// Process-wide singleton over the shared environment base. Holds the mapping from window view
    /// models to their SDM windows and tracks which window is active.
    /// </summary>
    public class AppEnvironment : SDMUtilities.Utilities.AppEnvironment
    {
        /// <summary>
        /// ExecutionAndPublication makes sure the constructor runs only once even under concurrent
        /// first access, so the global keyboard hook is installed a single time.
        /// </summary>
        private static readonly Lazy<AppEnvironment> _instance = new Lazy<AppEnvironment>(
            () => new AppEnvironment(), System.Threading.LazyThreadSafetyMode.ExecutionAndPublication);

        /// <summary>
        /// Serialises NavigateSdmLink so that two incoming links cannot both see no active window
        /// and each spawn a new one.
        /// </summary>
        private readonly object _navigationAsyncLocker = new object();

        /// <summary>
        ///     This flag will be reset when SDM process is terminated
        /// </summary>
        private bool _isInPreloadProcess;

        private FavoritesViewModel _favoritesViewModel;
        private SettingsViewModel _settingsViewModel;
        /// <summary>
        /// Entries are added on registration and removed by WindowOnClosed when the window
        /// closes.
        /// </summary>
        private readonly Dictionary<SdmWindowViewModel, SdmMainWindow> _sdmWindowViewModelWindowMapping = new Dictionary<SdmWindowViewModel, SdmMainWindow>();

        private AppEnvironment()
        {
            // The hook is installed for the lifetime of the instance and is released only in
            // Dispose.
            GlobalKeyboardController.Instance.HookUpGlobalKeyDownEvent();
        }

        /// <summary>
        ///     Whether or not SDM is in preload process. If true, the detection mechanism of process force-termination will kick in,
		///		otherwise it will be disabled.
		///		If the force-termination checking was disabled then setting the value to true again will enable it,
        /// </summary>
        public bool IsInPreloadProcess
        {
            get => _isInPreloadProcess;
            // Setting true starts force-termination detection and setting false stops it. Setting
            // the same value twice still calls Start or Stop again.
            set
            {
                _isInPreloadProcess = value;

                if (value)
                {
                    ProcessChecker.StartDetecting();
                }
                else
                {
                    ProcessChecker.StopDetecting();
                }
            }
        }

        /// <summary>
        ///     Whether SDM process is started as preload or link navigation
        /// </summary>
        public bool IsSessionStartedWithPreload { get; private set; }

        /// <summary>
        ///     The link navigation args that are last invoked on meta tab.
        /// </summary>
        public LinkNavigateEventArgs LastNavigationEventArgs { get; private set; }

        /// <summary>
        ///     The currently active SDM (Browser) window
        /// </summary>
        public SdmMainWindow ActiveWindow { get; private set; }

        /// <summary>
        ///     The corresponding vm of active window
        /// </summary>
        public SdmWindowViewModel ActiveSdmWindowViewModel
        {
            // This is a linear reverse lookup over the mapping, so it costs O(window count) on
            // every access. It returns null when the active window was never registered.
            get
            {
                if (ActiveWindow == null)
                {
                    return null;
                }

                foreach (var pair in _sdmWindowViewModelWindowMapping)
                {
                    if (pair.Value == ActiveWindow)
                    {
                        return pair.Key;
                    }
                }

                return null;
            }
        }

        /// <summary>
        ///     Whether or not (the window being in the) active sdm window is the foreground one of the system
        /// </summary>
        public bool IsActiveWindowForegroundWindow
        {
            get
            {
                if (ActiveWindow == null)
                {
                    return false;
                }

                var hWnd = ActiveWindow.GetHandle();

                // Compares native handles, so this is false whenever another process or a non-SDM
                // window holds the foreground.
                return hWnd.Equals(Win.GetForegroundWindow());
            }
        }


        /// <summary>
        /// Created lazily on first access. This is not synchronised, so concurrent first calls
        /// could each build an instance.
        /// </summary>
        public FavoritesViewModel FavoriteViewModel =>
            _favoritesViewModel ?? (_favoritesViewModel = FavoritesViewModel.FromDefaultSdmFavoritesOnlineLocation());

        public SettingsViewModel SettingsViewModel => _settingsViewModel ?? (_settingsViewModel = new SettingsViewModel());

        public static AppEnvironment Instance => _instance.Value;

        public void ActivateSdmWindow(SdmWindowViewModel viewModel)
        {
            InvokeOnMainDispatcher(() =>
            {
                try
                {
                    // The indexer throws KeyNotFoundException for an unregistered view model, and
                    // the catch below only logs it.
                    var window = _sdmWindowViewModelWindowMapping[viewModel];

                    // A minimised window is restored first, otherwise bringing it to the
                    // foreground would leave it invisible.
                    if (window.WindowState == WindowState.Minimized)
                    {
                        window.WindowState = WindowState.Normal;
                    }

                    Win.SetForegroundWindow(window.GetHandle());
                }
                catch (Exception e)
                {
                    Logger.LogError("Failed to activate SDM window", e);
                }
            });
        }

        public  void CreateNewSdmMainWindow(IEnumerable<IDocumentDefinition> documentDefinitions)
        {
            InvokeOnMainDispatcher(() =>
            {
                try
                {
                    var window = new SdmMainWindow();
                    // Show comes before reading DataContext and navigating, so each document
                    // definition is opened in a window that is already visible.
                    window.Show();

                    var viewModel = window.DataContext as SdmWindowViewModel;

                    if (viewModel == null)
                    {
                        Logger.LogError("Failed to obatin master view model for the newly spawned window.");
                        return;
                    }

                    // Each definition is navigated in order. An empty sequence leaves the window
                    // on whatever its view model loads by default.
                    foreach (var documentDefinition in documentDefinitions)
                    {
                        viewModel.NavigateToDocumentDefinition(documentDefinition);
                    }
                }
                catch (Exception e)
                {
                    Logger.LogError("Failed to create SDM main window.", e);
                }
            });
        }

        public void CreateNewSdmMainWindow(IDocumentDefinition documentDefinition) =>
            CreateNewSdmMainWindow(new[] { documentDefinition });

        public void CreateNewSdmMainWindow(string linkParameterString) =>
            CreateNewSdmMainWindow(new LinkNavigateEventArgs(linkParameterString));

        public void CreateNewSdmMainWindow(LinkNavigateEventArgs args)
        {
            InvokeOnMainDispatcher(() =>
            {
                try
                {
                    // Unlike the document overload, the window is not shown yet. Preload creates
                    // it hidden and still navigates it.
                    var window = new SdmMainWindow();
                    var viewModel = window.DataContext as SdmWindowViewModel;

                    if (viewModel == null)
                    {
                        Logger.LogError("Failed to obatin master view model for the newly spawned window.");
                        return;
                    }

                    // The sidebar state is applied before navigation so the first page renders
                    // with the requested layout.
                    viewModel.IsSidePanelOn = args.ShowSidebar;

                    if (!args.IsPreload)
                    {
                        window.Show();
                    }

                    viewModel.NavigateToSdmLink(args);
                }
                catch (Exception e)
                {
                    Logger.LogError("Failed to create new SDM window with link nav args", e);
                }
            });
        }

        public void CreateNewSdmMainWindow()
        {
            InvokeOnMainDispatcher(() =>
            {
                // The homepage address is read on the UI thread because SettingsViewModel may be
                // created lazily here.
                CreateNewSdmMainWindow(new MutableDocumentDefinition(SettingsViewModel.HomepageAddress));
            });
        }

        /// <summary>
        ///     Call this upon recieving SDM link and navigate there
        ///     -- Testing Purpose --
        /// </summary>
        public void NavigateSdmLink(LinkNavigateEventArgs args)
        {
            lock (_navigationAsyncLocker)
            {
                // This is recorded before the early return, so even an ignored preload request
                // becomes the last navigation args.
                LastNavigationEventArgs = args;

                //This happens so arely that we can even ignore it
                if (args.IsPreload && ActiveSdmWindowViewModel != null)
                {
                    // A preload arriving when a window already exists would otherwise navigate the
                    // user's visible window, so it is dropped.
                    return;
                }

                if (args.IsPreload)
                {
                    IsSessionStartedWithPreload = true;
                }
                else
                {
                    // Usage logging runs off the locked path so that a slow logger does not hold
                    // up navigation. Preload requests are not logged.
                    ExecuteAsync(() =>
                    {
                        UsageLogger.Log(SdmUsageEvent.UrlRequest, args.CallingAppId);
                    });
                }

                // With no active window the link opens in a new window. Otherwise it reuses the
                // active one.
                if (ActiveSdmWindowViewModel == null)
                {
                    CreateNewSdmMainWindow(args);
                }
                else
                {
                    ActiveSdmWindowViewModel.NavigateToSdmLink(args);
                }
            }
        }

        /// <summary>
        ///     Call this when a view model of sdm window is being created and should be registered
        /// </summary>
        public void RegisterSdmWindowViewModel(SdmWindowViewModel viewModel, SdmMainWindow window)
        {
            try
            {
                // Dictionary.Add throws on a duplicate view model. The catch only logs it, so
                // events are not hooked twice and the window does not become active again.
                _sdmWindowViewModelWindowMapping.Add(viewModel, window);
                HookWindowEvents(window);
                // A newly registered window becomes the active one immediately, before its first
                // Activated event.
                OnActiveWindowChanged(window);
            }
            catch (Exception e)
            {
                Logger.LogError("Failed to register SDM window view model", e);
            }
        }

        /// <summary>
        ///     Obtain the window according to the corrsponding view model
        /// </summary>
        public SdmMainWindow GetWindowFromViewModel(SdmWindowViewModel viewModel)
        {
            if (!_sdmWindowViewModelWindowMapping.ContainsKey(viewModel))
            {
                return null;
            }

            return _sdmWindowViewModelWindowMapping[viewModel];
        }

        public SdmWindowViewModel GetTopSdmWindowViewModel()
        {
            // Falls back to an arbitrary registered window when none is active. Dictionary key
            // order is not a defined ordering.
            if (ActiveSdmWindowViewModel == null)
            {
                if (_sdmWindowViewModelWindowMapping.Count == 0)
                {
                    return null;
                }

                //Just return the first key in the mapping
                return _sdmWindowViewModelWindowMapping.Keys.First();
            }

            return ActiveSdmWindowViewModel;
        }

        /// <summary>
        ///     Small window indicates the current workload
        /// </summary>
        public AsyncWindowSpawner<AsyncProgressBarWindow> ShowAsyncProgressBar()
        {
            if (ActiveWindow != null)
            {
                return ActiveWindow.ShowAysncProgressBar(null);
            }
            else
            {
                // With no active window a spawner that shows nothing is returned, so callers can
                // still dispose it unconditionally.
                return new AsyncWindowSpawner<AsyncProgressBarWindow>();
            }
        }

        public AsyncWindowSpawner<AsyncProgressBarWindow> ShowAsyncProgressBar(INotifyWorkloadFinished notifier)
        {
            if (ActiveWindow != null)
            {
                return ActiveWindow.ShowAysncProgressBar(notifier);
            }
            else
            {
                return new AsyncWindowSpawner<AsyncProgressBarWindow>();
            }
        }

        public override void Dispose()
        {
            // Note: it is very important to unload hook to avoid unmanaged exceptions.
            GlobalKeyboardController.Instance.UnhookKeyboard();
            base.Dispose();
		}

        /// <summary>
        ///     Log message sent from keyboard controller.
        /// </summary>
        /// <param name="message"></param>
        public static void LogKeyboardDebuggingMessage(string message)
        {
            if (!DebugSettings.ShouldEnableKeyboardDebugLogging)
            {
                return;
            }

            Logger.LogDebug(message);
        }

        /// <summary>
        ///     Notify the user of a message in info bar
        /// </summary>
        public void ShowMessage(string text, SdmInfoBarType messageType = SdmInfoBarType.Info)
        {
            // Background priority defers the message until pending layout and input work has run.
            BeginInvokeOnMainDispatcher(() =>
                {
                    try
                    {
                        var viewModel = GetTopSdmWindowViewModel();

                        if (viewModel == null)
                        {
                            Logger.LogWarning("Trying to show message while there is no active window VM");
                            return;
                        }

                        viewModel.InformationBarViewModel.ShowMessage(text, messageType);
                    }
                    catch (Exception e)
                    {
                        Logger.LogError("Failed to show message", e);
                    }
                },
                DispatcherPriority.Background);
        }

        /// <summary>
        ///     Should be invoked when activated window changed
        ///     Maintains all windows' proper parent-children relation so that all windows prompted by various dialogs can be set
        ///     to proper parent window
        /// </summary>
        private void OnActiveWindowChanged(SdmMainWindow window)
        {
            try
            {
                // The active window is updated before the interop work, so it stays current even
                // if setting the dialog parent throws.
                ActiveWindow = window;
                var windowHandle = new WindowInteropHelper(window);
                var mgr = new AuthDialog();

                //Set the parent window of logon dialog and messagebox (if used)
                mgr.SetParentWindow(windowHandle.Handle.ToInt32());
            }
            catch (Exception e)
            {
                Logger.LogError(e);
            }
        }

        #region Hooking up window's event

        private void HookWindowEvents(SdmMainWindow window)
        {
            window.Activated += WindowOnActivated;
            window.Closed += WindowOnClosed;
        }

        private void UnhookWindowEvents(SdmMainWindow window)
        {

			window.Activated -= WindowOnActivated;
            window.Closed -= WindowOnClosed;
		}

        private void WindowOnClosed(object sender, EventArgs eventArgs)
        {
            if (!(sender is SdmMainWindow window))
            {
                Logger.LogError("Wrong type of window is passed in as sender.");
                return;
            }

            // Unhooking on close stops a closed window from becoming active again and lets the
            // handlers go, and the mapping entry is removed.
            UnhookWindowEvents(window);

            var closedViewModels = _sdmWindowViewModelWindowMapping.Where(p => p.Value == window).Select(p => p.Key).ToList();
            foreach (var closedViewModel in closedViewModels)
            {
                _sdmWindowViewModelWindowMapping.Remove(closedViewModel);
            }

            if (ActiveWindow == window)
            {
                ActiveWindow = null;
            }
        }

        private void WindowOnActivated(object sender, EventArgs eventArgs)
        {
            if (!(sender is SdmMainWindow window))
            {
                Logger.LogError("Wrong type of window is passed in as sender.");
                return;
            }
			
            OnActiveWindowChanged(window);
		}

        #endregion
	}
}
