/*
 * Hosts HTML content, run by a browser view model, in either a WPF window or a WinForms wrapper;
 * the WF-suffixed members are the WinForms copy of the same logic. A show call builds the host and
 * wires the browser's requests to handlers. It then loads the content and displays the window
 * parked at _hideDistance. When the browser raises ReadyToShowDialog, posted dispatcher actions
 * move the window to its saved position in _prevTop/_prevLeft. Being hidden means being parked
 * there, with the intended spot saved. After the Closed handler copies the dialog results, Show,
 * ShowModal and the WinForm show methods throw HtmlDialogMultipleUseException.
 */
using System;
using System.Windows.Interop;
using System.Windows;
using System.Windows.Threading;
using BelreVo.Platform.Browser;
using BelreVo.Platform.Presentation.Theming;

namespace BelreVo.Platform.Dialogs {
    public class HtmlDialog : IDisposable {
        /// <summary>
        /// Set once by Dispose. ShowWindow and ShowWindowWF check it, so show actions already
        /// queued on a dispatcher do nothing after disposal.
        /// </summary>
        private bool _disposed;
        /// <summary>
        /// Set by the Closed handler; RaiseIfAlreadyClosed throws on it, and the show helpers skip
        /// late queued actions because of it.
        /// </summary>
        private bool _closed;
        /// <summary>
        /// Created once in the constructor and shared by whichever host gets built; the prepare
        /// methods push the caller's settings into it and subscribe to its requests.
        /// </summary>
        private readonly BrowserControlViewModel _browserControlViewModel;
        private HtmlDialogViewModel _htmlDialogViewModel;
        private HtmlDialogWindow _htmlDialogWindow;
        private WindowInteropHelper _htmlDialogWindowHelper;
        private HtmlDialogWinFormWrapper _htmlDialogWinformWindow;
        /// <summary>
        /// Dispatcher of the thread that called PrepareToShowWF; every later change to the WinForms
        /// window is posted through it.
        /// </summary>
        private Dispatcher _winFormDispatcher;
        /// <summary>
        /// Set by the Theme setter and cleared by the queued CleanTheme action, so several theme
        /// changes before that action runs apply the color once.
        /// </summary>
        private bool _themeDirty;
        private ThemeInfo _theme;
        /// <summary>
        /// Position in DIPs that the window returns to when shown. Holding _hideDistance means no
        /// position is saved, and ShowWindow then leaves the window where it is.
        /// </summary>
        private double _prevTop;
        private double _prevLeft;
        /// <summary>
        /// Coordinate used for both top and left while the window is logically hidden; also the
        /// "nothing saved" value for _prevTop/_prevLeft.
        /// </summary>
        private double _hideDistance = -10000;
        /// <summary>
        /// Logical hidden state; while true, move requests only update the saved position and the
        /// window stays parked.
        /// </summary>
        private bool _hidden;
        /// <summary>
        /// Set by ShowRequested and cleared by HideRequested; the ready handler shows and activates
        /// the window only when it is true.
        /// </summary>
        private bool _showOnReady;
        /// <summary>
        /// Becomes true when the browser raises ReadyToShowDialog; before that, a show request
        /// leaves the actual showing to the ready handler.
        /// </summary>
        private bool _isReady;
        /// <summary>
        /// Runs the same dispose path when Dispose was never called.
        /// </summary>
        ~HtmlDialog() {
            Dispose(false);
        }
        public void Dispose() {
            Dispose(true);
            GC.SuppressFinalize(this);
        }
        /// <summary>
        /// The _disposed guard makes repeat calls no-ops. Disposal of the browser view model is
        /// queued on the host's dispatcher, so it runs on that dispatcher's thread. The WinForms
        /// wrapper itself is disposed at once.
        /// </summary>
        private void Dispose(bool disposing) {
            if(!_disposed) {
                _disposed = true;
                if(_htmlDialogWindow != null) {
                    _htmlDialogWindow.Dispatcher.BeginInvoke(new Action(() => { _browserControlViewModel.Dispose(); }));
                }

                if(_htmlDialogWinformWindow != null) {
                    _htmlDialogWinformWindow.Dispose();
                    _winFormDispatcher.BeginInvoke(new Action(() => { _browserControlViewModel.Dispose(); }));
                }
            }
        }
        // Html, Url, and JsonConfig are passed to the HTML content via Atlas.
        //  * If the dialog is opened using the Atlas API then Url and JsonConfig are set to the
        //    URL and JSON configuration provided to the Atlas API,
        //  * If the Atlas API is used to open the dialog and the Atlas API was passed HTML code
        //    AND HTML is null, then Html will already be set and Url will be set to
        //    "about:blank".
        //  * If the HtmlDialog class is being used in C#, then only Html or Url needs to be set
        //    by the consuming application.
        public string Html { get; set; }
        public string Url { get; set; }
        public string Service { get; set; }
        public string JsonConfig { get; set; }
        public bool StartHidden { get; set; }

        // Fallback HTML for when the Url does not exist. e.g. it can be a redirect to another server.
        public string FallbackHtml { get; set; }

        // Arguments get passed to the HTML code through Atlas.
        // If the dialog is opened through Atlas, then this gets set from the web side.
        // If the dialog is opened through BelreVo.Platform.Dialogs, then this should be set by the application.
        public string[] Arguments { get; set; }
        public string Argument { get; set; }

        /// <summary>
        /// Int32.MinValue means unset; the load handler then keeps the position the window already
        /// had when it loaded.
        /// </summary>
        public int InitialTop { get; set; }
        public int InitialLeft { get; set; }

        // Theme of the window.
        // This is set to ThemeInfo.Carbon by default. Setting Theme to null also falls back to ThemeInfo.Carbon.
        public ThemeInfo Theme {
            get { return _theme; }
            set {
                _themeDirty = true;
                _theme = value;
            }
        }

        // Event handlers to be set by the consuming application.
        public event EventHandler Closed;

        // Results passed back by the HTML content when the dialog closes.
        public string[] DialogResults { get; private set; }
        public string DialogResult { get; private set; }
        /// <summary>
        /// Win32 handle applied as the window owner at the end of PrepareToShow; PrepareToShowWF
        /// does not read it.
        /// </summary>
        public IntPtr Owner { get; set; }
        /// <summary>
        /// Size in DIPs, 400 by 600 from the constructor; the WinForms path converts it to pixels.
        /// </summary>
        public double InitialHeight { get; set; }
        public double InitialWidth { get; set; }

        public HtmlDialog() : this(null) { }

        /// <summary>
        /// Seeds the sentinels described on the fields. Assigning Theme here marks it dirty, so the
        /// first CleanTheme applies Carbon. The parameterless constructor passes null for
        /// customizedApisNotary.
        /// </summary>
        public HtmlDialog(CustomizedJavascriptApisRegistryInterface customizedApisNotary) {
            _prevLeft = _hideDistance;
            _prevTop = _hideDistance;
            InitialHeight = 400;
            InitialWidth = 600;
            InitialTop = Int32.MinValue;
            InitialLeft = Int32.MinValue;
            Theme = ThemeInfo.Carbon;
            _browserControlViewModel = new BrowserControlViewModel(customizedApisNotary);
        }

        /// <summary>
        /// Handles Closing for both hosts. The browser gets a say only once loaded; InterceptClose
        /// returning true cancels the close, otherwise the close goes ahead.
        /// </summary>
        private void _htmlDialogWindow_Closing(object sender, System.ComponentModel.CancelEventArgs e) {
            if(_browserControlViewModel.IsBrowserLoaded) {
                e.Cancel = _browserControlViewModel.InterceptClose();
            }
        }
        /// <summary>
        /// Results are copied before the event is raised, so Closed handlers can already read
        /// DialogResult and DialogResults.
        /// </summary>
        private void _htmlDialogWindow_Closed(object sender, EventArgs e) {
            _closed = true;
            DialogResults = _browserControlViewModel.GetDialogResults();
            DialogResult = _browserControlViewModel.GetDialogResult();
            RaiseClosedEvent();
        }

        private void RaiseClosedEvent() {
            if(Closed != null) {
                Closed(this, EventArgs.Empty);
            }
        }

        /// <summary>
        /// Uses an empty array and an empty string rather than null, so the results read as empty
        /// until the dialog closes.
        /// </summary>
        private void ClearResults() {
            DialogResults = new String[] { };
            DialogResult = "";
        }

        /// <summary>
        /// Order matters here. The HWND is forced by EnsureHandle before the window is shown, so
        /// the browser has it before Load. Every browser request is subscribed before Load, so
        /// requests raised once loading starts find a handler.
        /// </summary>
        private void PrepareToShow() {
            //  create the dialog controller
            _htmlDialogViewModel = new HtmlDialogViewModel {
                Browser = _browserControlViewModel
            };

            // create the dialog view.
            _htmlDialogWindow = new HtmlDialogWindow {
                Height = InitialHeight,
                Width = InitialWidth,
                DataContext = _htmlDialogViewModel,
                ShowInTaskbar = false,
                WindowStartupLocation = WindowStartupLocation.Manual
            };
            // The window still starts parked even when StartHidden is false, because the Loaded
            // handler moves it to _hideDistance until the ready handler shows it.
            _hidden = StartHidden;
            _htmlDialogWindow.Loaded += _htmlDialogWindow_Loaded;
            _htmlDialogWindowHelper = new WindowInteropHelper(_htmlDialogWindow);
            _htmlDialogWindow.Closing += _htmlDialogWindow_Closing;
            _htmlDialogWindow.Closed += _htmlDialogWindow_Closed;

            // set dialog results to their initial values (in case of reuse)
            ClearResults();
            // Only queues the theme update, so the color is applied when the dispatcher runs its
            // pending work, after this method returns.
            CleanTheme();

            // set the browser's application HWND so the events from this window will come to the browser.
            _browserControlViewModel.SetAppHwnd(_htmlDialogWindowHelper.EnsureHandle());

            // give the browser information from the caller.
            _browserControlViewModel.FallbackHtml = FallbackHtml;
            _browserControlViewModel.Argument = Argument;
            _browserControlViewModel.Arguments = Arguments;
            _browserControlViewModel.Theme = Theme ?? ThemeInfo.Carbon;

            // listen for the browser's commands on how to manipulate itself
            _browserControlViewModel.SyncSizeRequested += _browserControlViewModel_SyncSizeRequested;
            _browserControlViewModel.SetThemeRequested += _browserControlViewModel_SetThemeRequested;
            _browserControlViewModel.ReadyToShowDialog += _browserControlViewModel_ReadyToShowDialog;
            _browserControlViewModel.ShowRequested += _browserControlViewModel_ShowRequested;
            _browserControlViewModel.HideRequested += _browserControlViewModel_HideRequested;
            _browserControlViewModel.MoveDialogByRequested += _browserControlViewModel_MoveDialogByRequested;
            _browserControlViewModel.SetDialogPositionRequested += _browserControlViewModel_SetDialogPositionRequested;
            _browserControlViewModel.GetDialogPositionRequested += _browserControlViewModel_GetDialogPositionRequested;

            // set the JS source and set the browser source data
            _browserControlViewModel.Html = Html;
            _browserControlViewModel.Url = Url;
            _browserControlViewModel.Service = Service;
            // A null JsonConfig is sent as an empty JSON object.
            _browserControlViewModel.JsonConfig = JsonConfig ?? "{}";

            // load it, but don't show it.
            _browserControlViewModel.Load();

            // set the window owner
            _htmlDialogWindowHelper.Owner = Owner;
        }

        /// <summary>
        /// The event args carry an offset; the base is the saved position when hidden, or the
        /// current window position. Example: hidden with _prevTop 100 and e.Top 20 saves 120 and
        /// the window stays parked; visible at Top 300, a move to 320 is queued. The args are
        /// changed in place, so the sender also sees the absolute target.
        /// </summary>
        private void _browserControlViewModel_MoveDialogByRequested(object sender, MoveEventArgs e) {
            e.Top += _hidden ? _prevTop : _htmlDialogWindow.Top;
            e.Left += _hidden ? _prevLeft : _htmlDialogWindow.Left;
            MoveDialogTo(e.Left, e.Top);
        }
        private void _browserControlViewModel_SetDialogPositionRequested(object sender, MoveEventArgs e) {
            MoveDialogTo(e.Left, e.Top);
        }
        /// <summary>
        /// While hidden, only the saved position changes, and ShowWindow applies it later.
        /// Otherwise the move is queued on the window's dispatcher.
        /// </summary>
        private void MoveDialogTo(double left, double top) {
            if(_hidden) {
                _prevTop = top;
                _prevLeft = left;
            } else {
                _htmlDialogWindow.Dispatcher.BeginInvoke(new Action(() => {
                    MoveWindow(_htmlDialogWindow, left, top);
                }), DispatcherPriority.Normal);
            }
        }
        /// <summary>
        /// The answer is returned by writing into the mutable event args.
        /// </summary>
        private void _browserControlViewModel_GetDialogPositionRequested(object sender, MoveEventArgs e) {
            e.Left = _htmlDialogWindow.Left;
            e.Top = _htmlDialogWindow.Top;
        }
        private void MoveWindow(HtmlDialogWindow win, double left, double top) {
            win.Top = top;
            win.Left = left;
        }

        /// <summary>
        /// Saves the intended position, which is InitialTop/InitialLeft unless unset and otherwise
        /// where WPF placed the window, and then parks the window. Example: InitialTop 50 with
        /// InitialLeft unset gives _prevTop 50 and _prevLeft equal to the window's current Left.
        /// </summary>
        private void _htmlDialogWindow_Loaded(object sender, RoutedEventArgs e) {
            _prevTop = InitialTop != Int32.MinValue ? InitialTop : _htmlDialogWindow.Top;
            _prevLeft = InitialLeft != Int32.MinValue ? InitialLeft : _htmlDialogWindow.Left;
            _htmlDialogWindow.Top = _hideDistance;
            _htmlDialogWindow.Left = _hideDistance;
        }
        /// <summary>
        /// Repeat hides return early. Clearing _showOnReady stops the ready handler's second action
        /// from showing the window.
        /// </summary>
        private void _browserControlViewModel_HideRequested(object sender, EventArgs e) {
            if(_hidden) {
                return;
            }
            _hidden = true;
            _showOnReady = false;
            _htmlDialogWindow.Dispatcher.BeginInvoke(new Action(() => {
                HideWindow(_htmlDialogWindow);
            }), DispatcherPriority.Normal);
        }
        /// <summary>
        /// The current position is saved only if the window isn't already parked, so hiding a
        /// parked window keeps the earlier saved spot.
        /// </summary>
        private void HideWindow(HtmlDialogWindow win) {
            _prevTop = win.Top != _hideDistance ? win.Top : _prevTop;
            _prevLeft = win.Left != _hideDistance ? win.Left : _prevLeft;
            win.Top = _hideDistance;
            win.Left = _hideDistance;
            win.ShowInTaskbar = false;
        }
        /// <summary>
        /// Both guards are needed because queued actions can run after close or dispose. The saved
        /// position is restored only when both coordinates hold real values.
        /// </summary>
        private void ShowWindow(HtmlDialogWindow win) {
            if(_disposed || _closed) {
                return;
            }
            win.Visibility = Visibility.Visible;
            win.ShowInTaskbar = true;
            if(_prevTop != _hideDistance && _prevLeft != _hideDistance) {
                win.Top = _prevTop;
                win.Left = _prevLeft;
            }
        }
        /// <summary>
        /// _showOnReady is set even when the window isn't hidden, so a later ready event will still
        /// show and activate it. ContextIdle is lower than Normal, so this action runs after work
        /// queued at Normal priority. If the browser isn't ready yet, the action does nothing and
        /// ReadyToShowDialog shows the window instead.
        /// </summary>
        private void _browserControlViewModel_ShowRequested(object sender, EventArgs e) {
            _showOnReady = true;
            if(!_hidden) {
                return;
            }
            _hidden = false;
            // Window gets shown on _browserControlViewModel_ReadyToShowDialog if StartHidden is true.
            _htmlDialogWindow.Dispatcher.BeginInvoke(new Action(() => {
                if (_isReady == true) {
                    ShowWindow(_htmlDialogWindow);
                    _htmlDialogWindow.Activate();
                }
            }), DispatcherPriority.ContextIdle);
        }
        /// <summary>
        /// Queues two Normal-priority actions that run in order: the first shows the window without
        /// activating it when StartHidden is false, and the second shows and activates it if a show
        /// was requested.
        /// </summary>
        private void _browserControlViewModel_ReadyToShowDialog(object sender, EventArgs e) {
            _isReady = true;
            _htmlDialogWindow.Dispatcher.BeginInvoke(new Action(() => {
                if(!StartHidden) {
                    ShowWindow(_htmlDialogWindow);
                }
            }), DispatcherPriority.Normal);
            _htmlDialogWindow.Dispatcher.BeginInvoke(new Action(() => {
                if(_showOnReady) {
                    ShowWindow(_htmlDialogWindow);
                    _htmlDialogWindow.Activate();
                }
            }), DispatcherPriority.Normal);
        }

        /// <summary>
        /// Going through the Theme setter marks the theme dirty, so CleanTheme applies the
        /// browser's choice.
        /// </summary>
        private void _browserControlViewModel_SetThemeRequested(object sender, EventArgs e) {
            Theme = _browserControlViewModel.Theme;
            CleanTheme();
        }

        private void _browserControlViewModel_SyncSizeRequested(object sender, EventArgs e) {
            _htmlDialogWindow.SizeToContent = SizeToContent.WidthAndHeight;
        }

        /// <summary>
        /// Runs on the window's dispatcher and does nothing unless a theme change is pending; a
        /// null Theme is drawn as Carbon.
        /// </summary>
        private void CleanTheme() {
            _htmlDialogWindow.Dispatcher.BeginInvoke(new Action(() => {
                if(_themeDirty) {
                    _themeDirty = false;
                    _htmlDialogWindow.setTheme((Theme ?? ThemeInfo.Carbon).Color);
                }
            }), DispatcherPriority.Normal);
        }

        private void RaiseIfAlreadyClosed() {
            if(_closed) {
                throw new HtmlDialogMultipleUseException();
            }
        }

        /// <summary>
        /// Returns at once; ShowModal blocks in ShowDialog until the window closes.
        /// </summary>
        public void Show() {
            RaiseIfAlreadyClosed();

            PrepareToShow();
            _htmlDialogWindow.Show();
        }
        public virtual void ShowModal() {
            RaiseIfAlreadyClosed();

            PrepareToShow();
            _htmlDialogWindow.ShowDialog();
        }

        /// <summary>
        /// The owner handle and theme are taken from the element, replacing any Owner or Theme set
        /// earlier.
        /// </summary>
        public void Show(FrameworkElement owner) {
            Owner = GetElementHwnd(owner);
            Theme = GetInheritedTheme(owner);
            PrepareToShow();
            _htmlDialogWindow.Show();
        }
        public void ShowModal(FrameworkElement owner) {
            Owner = GetElementHwnd(owner);
            Theme = GetInheritedTheme(owner);
            PrepareToShow();
            _htmlDialogWindow.ShowDialog();
        }

        /// <summary>
        /// TryFindResource searches up from the element and returns null when a key isn't found; a
        /// resource that isn't a string also becomes null through the as cast.
        /// </summary>
        private ThemeInfo GetInheritedTheme(FrameworkElement o) {
            var themeName = o.TryFindResource("ThemeName") as string;
            var themeColor = o.TryFindResource("ThemeColor") as string;
            return ThemeInfo.GetKnownTheme(themeName, themeColor);
        }

        /// <summary>
        /// Returns IntPtr.Zero when the element isn't hosted in an HwndSource, for example before
        /// its window exists.
        /// </summary>
        private IntPtr GetElementHwnd(FrameworkElement e) {
            var pTarget = PresentationSource.FromVisual(e) as HwndSource;
            return pTarget == null ? IntPtr.Zero : pTarget.Handle;
        }

        //for browser plugin
        public void ShowModalWinForm() {
            RaiseIfAlreadyClosed();
            // Builds the WinForms wrapper instead of the WPF window; ShowDialog blocks until it
            // closes.
            PrepareToShowWF();
            _htmlDialogWinformWindow.ShowDialog();
        }

        //for browser plugin
        public void ShowWinForm() {
            RaiseIfAlreadyClosed();
            PrepareToShowWF();
            _htmlDialogWinformWindow.Show();
        }

        /// <summary>
        /// Captures the current thread's dispatcher, so this must run on the thread that will own
        /// the form. Reading Handle forces the form's handle to be created before Load, matching
        /// the WPF path.
        /// </summary>
        private void PrepareToShowWF() {
            _winFormDispatcher = Dispatcher.CurrentDispatcher;

            int newHeight;
            int newWidth;
            WinFormUtils.ConvertDipToPixel(InitialWidth, InitialHeight, out newWidth, out newHeight);

            _htmlDialogWinformWindow = new HtmlDialogWinFormWrapper() {
                Browser = _browserControlViewModel,
                Size = new System.Drawing.Size(newWidth, newHeight)
            };
            _hidden = StartHidden;
            _htmlDialogWinformWindow.Load += _htmlDialogWrapper_LoadWF;
            _htmlDialogWinformWindow.Closing += _htmlDialogWindow_Closing;
            _htmlDialogWinformWindow.Closed += _htmlDialogWindow_Closed;

            // set dialog results to their initial values (in case of reuse)
            ClearResults();
            CleanThemeWF();

            // set the browser's application HWND so the events from this window will come to the browser.
            _browserControlViewModel.SetAppHwnd(_htmlDialogWinformWindow.Handle);

            // give the browser information from the caller.
            _browserControlViewModel.FallbackHtml = FallbackHtml;
            _browserControlViewModel.Argument = Argument;
            _browserControlViewModel.Arguments = Arguments;
            _browserControlViewModel.Theme = Theme ?? ThemeInfo.Carbon;

            // listen for the browser's commands on how to manipulate itself
            _browserControlViewModel.SyncSizeRequested += _browserControlViewModel_SyncSizeRequestedWF;
            _browserControlViewModel.SetThemeRequested += _browserControlViewModel_SetThemeRequestedWF;
            _browserControlViewModel.ReadyToShowDialog += _browserControlViewModel_ReadyToShowDialogWF;
            _browserControlViewModel.ShowRequested += _browserControlViewModel_ShowRequestedWF;
            _browserControlViewModel.HideRequested += _browserControlViewModel_HidFRequestedWF;
            _browserControlViewModel.MoveDialogByRequested += _browserControlViewModel_MoveDialogByRequestedWF;
            _browserControlViewModel.SetDialogPositionRequested += _browserControlViewModel_SetDialogPositionRequestedWF;
            _browserControlViewModel.GetDialogPositionRequested += _browserControlViewModel_GetDialogPositionRequestedWF;

            // set the JS source and set the browser source data
            _browserControlViewModel.Html = Html;
            _browserControlViewModel.Url = Url;
            _browserControlViewModel.Service = Service;
            _browserControlViewModel.JsonConfig = JsonConfig ?? "{}";

            // load it, but don't show it.
            _browserControlViewModel.Load();
        }

        /// <summary>
        /// Works in DIPs like the WPF handler: the form's pixel position is converted first, so
        /// offsets and saved positions share one unit.
        /// </summary>
        private void _browserControlViewModel_MoveDialogByRequestedWF(object sender, MoveEventArgs e) {
            double top, left;
            WinFormUtils.ConvertPixelToDip(_htmlDialogWinformWindow.Left, _htmlDialogWinformWindow.Top, out left, out top);
            e.Top += _hidden ? _prevTop : top;
            e.Left += _hidden ? _prevLeft : left;
            MoveDialogToWF(e.Left, e.Top);
        }
        private void _browserControlViewModel_SetDialogPositionRequestedWF(object sender, MoveEventArgs e) {
            MoveDialogToWF(e.Left, e.Top);
        }
        /// <summary>
        /// Queued through the captured dispatcher at the default Normal priority.
        /// </summary>
        private void MoveDialogToWF(double left, double top) {
            if(_hidden) {
                _prevTop = top;
                _prevLeft = left;
            } else {
                _winFormDispatcher.BeginInvoke(new Action(() => {
                    MoveWindowWF(_htmlDialogWinformWindow, left, top);
                }));
            }
        }
        private void _browserControlViewModel_GetDialogPositionRequestedWF(object sender, MoveEventArgs e) {
            double left, top;
            WinFormUtils.ConvertPixelToDip(_htmlDialogWinformWindow.Left, _htmlDialogWinformWindow.Top, out left, out top);
            e.Left = left;
            e.Top = top;
        }
        /// <summary>
        /// Positions are kept in DIPs and turned into pixels only at this last step.
        /// </summary>
        private void MoveWindowWF(HtmlDialogWinFormWrapper win, double left, double top) {
            int newLeft, newTop;
            WinFormUtils.ConvertDipToPixel(left, top, out newLeft, out newTop);
            win.Top = newTop;
            win.Left = newLeft;
        }

        /// <summary>
        /// Same logic as the WPF Loaded handler, with the form's position converted to DIPs and the
        /// parking coordinate converted to pixels.
        /// </summary>
        private void _htmlDialogWrapper_LoadWF(object sender, EventArgs e) {
            double left, top;
            WinFormUtils.ConvertPixelToDip(_htmlDialogWinformWindow.Left, _htmlDialogWinformWindow.Top, out left, out top);
            _prevTop =  InitialTop!=Int32.MinValue?InitialTop:top;
            _prevLeft = InitialLeft!=Int32.MinValue?InitialLeft:left;
            int newLeft, newTop;
            WinFormUtils.ConvertDipToPixel(_hideDistance, _hideDistance, out newLeft, out newTop);
            _htmlDialogWinformWindow.Top = newTop;
            _htmlDialogWinformWindow.Left = newLeft;
        }
        private void _browserControlViewModel_HidFRequestedWF(object sender, EventArgs e) {
            if(_hidden) {
                return;
            }
            _hidden = true;
            _showOnReady = false;
            _winFormDispatcher.BeginInvoke(new Action(() => {
                HideWindowWF(_htmlDialogWinformWindow);
            }));
        }
        /// <summary>
        /// The comparison with _hideDistance is made in DIPs after converting the form's pixel
        /// position.
        /// </summary>
        private void HideWindowWF(HtmlDialogWinFormWrapper win) {
            double left, top;
            WinFormUtils.ConvertPixelToDip(win.Left, win.Top, out left, out top);
            _prevTop = top != _hideDistance ? top : _prevTop;
            _prevLeft = left != _hideDistance ? left : _prevLeft;
            int newLeft, newTop;
            WinFormUtils.ConvertDipToPixel(_hideDistance, _hideDistance, out newLeft, out newTop);
            win.Top = newTop;
            win.Left = newLeft;
        }
        /// <summary>
        /// Unlike the WPF version, this doesn't change any taskbar setting.
        /// </summary>
        private void ShowWindowWF(HtmlDialogWinFormWrapper win) {
            if(_disposed || _closed) {
                return;
            }
            win.Visible = true;
            if(_prevTop != _hideDistance && _prevLeft != _hideDistance) {
                int newLeft, newTop;
                WinFormUtils.ConvertDipToPixel(_prevLeft, _prevTop, out newLeft, out newTop);
                win.Top = newTop;
                win.Left = newLeft;
            }
        }
        /// <summary>
        /// Same logic as the WPF handler, but the action is queued at the default Normal priority
        /// rather than ContextIdle.
        /// </summary>
        private void _browserControlViewModel_ShowRequestedWF(object sender, EventArgs e) {
            _showOnReady = true;
            if(!_hidden) {
                return;
            }
            _hidden = false;
            // Window gets shown on _browserControlViewModel_ReadyToShowDialog if StartHidden is true.
            _winFormDispatcher.BeginInvoke(new Action(() => {
                if (_isReady == true) {
                    ShowWindowWF(_htmlDialogWinformWindow);
                    _htmlDialogWinformWindow.Activate();
                }
            }));
        }
        private void _browserControlViewModel_ReadyToShowDialogWF(object sender, EventArgs e) {
            _isReady = true;
            _winFormDispatcher.BeginInvoke(new Action(() => {
                if(!StartHidden) {
                    ShowWindowWF(_htmlDialogWinformWindow);
                }
            }));
            _winFormDispatcher.BeginInvoke(new Action(() => {
                if(_showOnReady) {
                    ShowWindowWF(_htmlDialogWinformWindow);
                    _htmlDialogWinformWindow.Activate();
                }
            }));
        }

        /// <summary>
        /// GrowAndShrink lets the form both grow and shrink to fit its content.
        /// </summary>
        private void _browserControlViewModel_SyncSizeRequestedWF(object sender, EventArgs e) {
            _htmlDialogWinformWindow.AutoSize = true;
            _htmlDialogWinformWindow.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
            _htmlDialogWinformWindow.DisableAutoResize();
        }

        private void _browserControlViewModel_SetThemeRequestedWF(object sender, EventArgs e) {
            Theme = _browserControlViewModel.Theme;
            CleanThemeWF();
        }

        /// <summary>
        /// WinForms version of CleanTheme, queued on the captured dispatcher.
        /// </summary>
        private void CleanThemeWF() {
            _winFormDispatcher.BeginInvoke(new Action(() => {
                if(_themeDirty) {
                    _themeDirty = false;
                    _htmlDialogWinformWindow.SetTheme((Theme ?? ThemeInfo.Carbon).Color);
                }               
            }));
        }

        // Send a customized javascript event to the browser control.
        public void ExecuteCustomizedJSEvent(String eventName, Object[] argument) {
            // Forwards to the browser view model, which exists from construction onward.
            _browserControlViewModel.ExecuteCustomizedJSEvent(eventName, argument);
        }

        // Send a customized javascript event to the browser control; the value returned by the
        // javascript handler is passed back through rvalCallback.
        public void ExecuteCustomizedJSEventWithReturnValue(String eventName, Object[] argument, ReturnValueCallback rvalCallback) {
            _browserControlViewModel.ExecuteCustomizedJSEventWithReturnValue(eventName, argument, rvalCallback);
        }

        public Object GetProperty(String propertyName) {
            return _browserControlViewModel.GetProperty(propertyName);
        }

        public void SetProperty(String propertyName, Object value) {
            // Writes go through the view model's UpdateProperty.
            _browserControlViewModel.UpdateProperty(propertyName, value);
        }
    }
}
