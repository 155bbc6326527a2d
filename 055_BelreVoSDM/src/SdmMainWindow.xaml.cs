/*
 * Hosts the application's main window and wires it to its view model and the shared application
 * environment. The constructor builds the XAML tree, creates and binds SdmWindowViewModel,
 * registers both with AppEnvironment, then picks a window style from the current state. State
 * changes switch between a borderless glass style and a bordered gradient style with an extra
 * margin. The window shows itself once the view model leaves hidden mode. Progress and message
 * bars are separate windows placed over named placeholder grids, and IWindowAbstraction members
 * forward directly to the window's own members.
 */
namespace BelreVo.SDM {
    using SDMUtilities.Models;
    using System;
    using System.Windows;
    using System.ComponentModel;

    using SDMUtilities.Utilities;
    using EvtaTra.Utilities;
    using BelreVo.SDM.WPF.Controls.General;

    using BelreVo.SDM.WPF;
    using BelreVo.SDM.WPF.Controls;
    using BelreVo.SDM.WPF.Model.Interface;
    using BelreVo.SDM.WPF.Utilities;
    using System.Windows.Interop;
    using System.Windows.Controls;
    using System.Windows.Controls.Primitives;
    using WindowState = System.Windows.WindowState;
    using System.Windows.Media.Animation;
    using BelreVo.SDM.WPF.ViewModels.Specialized;
    using System.Windows.Threading;
    using EvtaTra.Utilities.ExtensionMethods;

    /// <summary>
    /// Interaction logic for SdmMainWindow.xaml
    /// </summary>
    public partial class SdmMainWindow : SdmWindowBase, IWindowAbstraction {
        #region Data Members

        /// <summary>
        /// Static, so the startup performance entry and the usage event are logged once per
        /// process, not once per window.
        /// </summary>
        private static bool _isFirstWindowShown;
        /// <summary>
        /// Null until RecordLastControlHadFocus is called; FocusOnLastControlHadFocus then falls
        /// back to ContentHost.
        /// </summary>
        private IInputElement _lastControlHadFocus;
        private SdmWindowViewModel _vm;

        #endregion
        public SdmMainWindow () {
            InitializeComponent ();

            // Runs after InitializeComponent so the DataContext is set on a fully built element
            // tree.
            InitializeViewModel ();
            //This should happen after the viewmodel is bound to UI.
            InitializeDynamicUi ();

            Loaded += OnLoaded;
        }

        #region Register Event Handlers

        private void OnLoaded (object sender, RoutedEventArgs routedEventArgs) {
            if (!_isFirstWindowShown) {
                if (!WPF.AppEnvironment.Instance.IsSessionStartedWithPreload) {
                    PerformanceLogger.LogPerformanceEntry ("SDM StartUp", App.GlobalStartTime);
                }

                // Logged for the first window even in a preload session; only the performance
                // entry depends on preload.
                UsageLogger.Log (SdmUsageEvent.SdmProcessCreated, WPF.AppEnvironment.Instance.LastNavigationEventArgs.CallingAppId);

                _isFirstWindowShown = true;
            }
        }

        private void InitializeViewModel () {
            _vm = new SdmWindowViewModel ();
            // Subscribed before NotifyBoundToUi, so a change of IsInHiddenMode raised while the
            // components initialize is still handled.
            _vm.PropertyChanged += VmOnPropertyChanged;

            DataContext = _vm;

            //Notify viewmodel components, that they are now bound to UI. This will cause the internal components to initialize
            _vm.NotifyBoundToUi (this);

            //Register the view model and this window - this is required by most app commands.
            WPF.AppEnvironment.Instance.RegisterSdmWindowViewModel (_vm, this);
        }
        #endregion

        #region Event Handlers
        private void InitializeDynamicUi () {
            // Minimized also takes the else branch and gets the no-shadow style.
            if (WindowState == WindowState.Normal) {
                SetToDropShadowTheme ();
            } else {
                SetToNoShadowTheme ();
            }
        }

        protected override void OnGotFocus (RoutedEventArgs e) {
            base.OnGotFocus (e);
            if (SDMUtilities.Utilities.DebugSettings.ShouldEnableFocusDebugging) {
                Logger.LogWarning ("Main window got focus.");
            }
        }

        protected override void OnLostFocus (RoutedEventArgs e) {
            base.OnLostFocus (e);
            if (SDMUtilities.Utilities.DebugSettings.ShouldEnableFocusDebugging) {
                Logger.LogWarning ("Main window lost focus.");
            }
        }

        protected override void OnStateChanged (EventArgs e) {
            base.OnStateChanged (e);

            // Minimized has no case, so margin and style keep whatever the previous state set.
            switch (WindowState) {
                case WindowState.Normal:
                    ToggleExtraMargin (false);
                    SetToDropShadowTheme ();
                    break;
                case WindowState.Maximized:
                    // Maximized uses a 5-unit margin on the outer border; Normal resets it to 0.
                    ToggleExtraMargin (true);
                    SetToNoShadowTheme ();
                    break;
            }
        }

        private void VmOnPropertyChanged (object sender, PropertyChangedEventArgs e) {
            //Once the window leaves hidden mode, show it if it is not visible yet.
            if (e.PropertyName != nameof (_vm.IsInHiddenMode)) {
                return;
            }

            if (_vm.IsInHiddenMode) {
                return;
            }
            // The window is shown only if it is not visible already; either way the handler
            // unsubscribes below.
            if(Visibility != Visibility.Visible) {
                Show ();
            }
            // Unsubscribing after the first exit from hidden mode means later hidden-mode changes
            // never reshow or hide the window.
            _vm.PropertyChanged -= VmOnPropertyChanged;
        }

        /// <summary>
        /// Event handler for Close event of SDM window
        /// </summary>
        protected override void OnClosing (CancelEventArgs e) {
            try {
                // A view-model failure is logged and swallowed so base.OnClosing still runs and
                // closing proceeds unless another handler cancels it.
                _vm.OnWindowClosing ();
            } catch (Exception ex) {
                Logger.LogError (ex);
            }
            base.OnClosing (e);
        }
        #endregion

        #region public functions
        public void FocusOnLastControlHadFocus () {

            if (_lastControlHadFocus != null) {
                _lastControlHadFocus.Focus ();
                return;
            }

            ContentHost.Focus ();
        }

        public void RecordLastControlHadFocus (IInputElement control) {
            _lastControlHadFocus = control;
        }

        /// <summary>
        /// Expands the window to maximized state or collapses it to normal state.
        /// </summary>
        public void ToggleWindowState () {
            // Minimized is left unchanged by the toggle.
            if (WindowState == WindowState.Normal) {
                WindowState = WindowState.Maximized;
            } else if (WindowState == WindowState.Maximized) {
                WindowState = WindowState.Normal;
            }
        }
        #endregion

        private void SetToDropShadowTheme () {
            var glassStyle = (Style) Resources["GlassStyle"];
            Style = glassStyle;
            WindowStyle = WindowStyle.None;
        }

        private void SetToNoShadowTheme () {
            WindowStyle = WindowStyle.SingleBorderWindow;
            var gradientStyle = (Style) Resources["GradientStyle"];
            Style = gradientStyle;
        }

        private void ToggleExtraMargin (bool enableExtraMargin) {
            OutterBorder.Margin = enableExtraMargin ? new Thickness (5) : new Thickness (0);
        }

#region Async Notifications
        /// <summary>
        ///     Returns the rectangle that asynchronous work tasks notifications will use
        /// </summary>
        private Rect GetProgressBarTargetRectangle() {
            try {
                // Dispatcher.Invoke runs the lookup synchronously on the window's thread, so this
                // can be called from a background thread and still return the measured rect.
                return (Rect)Dispatcher.Invoke(DispatcherPriority.Normal, new Func<Rect>(GetProgressBarTargetRectangleImpl));
            }
            catch (Exception ex) {
                Logger.LogError("Failed to get progress bar target rectangle", ex);
                return new Rect();
            }
        }

        private Rect GetProgressBarTargetRectangleImpl() {
            try {
                var target = this.TryFindVisualChildByName<Grid>("ProgressBarPlaceHolder");
                // An empty Rect has zero width and height, which ShowAysncProgressBar treats as a
                // reason not to spawn.
                if (target == null) {
                    Logger.LogWarning("Failed to obtain progress bar placeholder.");
                    return new Rect();
                } else {
                    return target.GetAbsoluteRect();
                }
            } catch (Exception ex) {
                Logger.LogWarning("Failed to get progress bar target rectangle - returning empty rectangle instead.", ex);
                return new Rect();
            }

        }

        public AsyncWindowSpawner<AsyncProgressBarWindow> ShowAysncProgressBar(INotifyWorkloadFinished notifier = null) {
            try {
                var targetRect = GetProgressBarTargetRectangle();
                // Missing placeholder, a lookup failure and a collapsed placeholder all reach here
                // as a zero size, so callers must handle a null spawner.
                if (targetRect.Width <= 0 || targetRect.Height <= 0) {
                    Logger.LogWarning("Invalid target rect, progress bar will not spawn.");
                    return null;
                }

                // Both spawners use the same factory; the window is created by the spawner from
                // the captured rect, and the notifier is passed only when one was given.
                if (notifier == null) {
                    return new AsyncWindowSpawner<AsyncProgressBarWindow>(() =>
                        new AsyncProgressBarWindow(targetRect, this));
                }

                return new AsyncWindowSpawner<AsyncProgressBarWindow>(() =>
                    new AsyncProgressBarWindow(targetRect, this), notifier);
            } catch (Exception ex) {
                Logger.LogWarning("Failed to show async progress bar", ex);
                return null;
            }
        }

        public void ShowMessage(InformationBarViewModel informationBarViewModel) {
            try {
                // The message window is positioned over the placeholder's absolute rect and shown
                // non-modally, so this method returns without waiting for it.
                var target = this.TryFindVisualChildByName<Grid>("MessageBarPlaceHolder");
                if (target == null) {
                    Logger.LogWarning("Failed to obtain message bar placeholder.");
                    return;
                }
                var targetRect = target.GetAbsoluteRect();
                var messageBarWindow = new MessageBarWindow(this, targetRect, informationBarViewModel);
                messageBarWindow.Show();

            } catch (Exception ex) {
                Logger.LogError("Failed to show info bar", ex);
            }
        }
#endregion

        #region IWindowAbstraction
        /// <summary>
        /// Explicit implementations so code holding only the interface reads and moves this window
        /// through its own WindowState, Left and Top.
        /// </summary>
        WindowState IWindowAbstraction.WindowState {
            get {
                return WindowState;
            }
            set {
                WindowState = value;
            }
        }
        double IWindowAbstraction.Left {
            get {
                return Left;
            }
            set {
                Left = value;
            }
        }
        double IWindowAbstraction.Top {
            get {
                return Top;
            }
            set {
                Top = value;
            }
        }
        void IWindowAbstraction.Close () {
            Close ();
        }
        /// <summary>
        /// Forwarding to the base events means handlers added through the interface fire together
        /// with direct subscribers, and removal undoes exactly that addition.
        /// </summary>
        event EventHandler IWindowAbstraction.StateChanged {
            add {
                base.StateChanged += value;
            }
            remove {
                base.StateChanged -= value;
            }
        }

        event CancelEventHandler IWindowAbstraction.Closing {
            add {
                base.Closing += value;
            }
            remove {
                base.Closing -= value;
            }
        }
        #endregion
    }

}
