/*
 * A WPF window that restyles itself to match the view model's current screen, keeps itself inside
 * its screen's working area, and handles its own maximize, restore, close and hyperlink commands.
 * When a new ApplicationViewModel arrives as DataContext, the window subscribes to its
 * PropertyChanged, and each change of CurrentViewModel runs UpdateWindowResizeMode. That method
 * and StateChanged both end in UpdateOAuthPadding, so padding follows both the current screen and
 * the maximized state. Placement runs twice: once when the native handle first exists and again on
 * Loaded, when layout has set the final size.
 */
using System;
using System.Diagnostics;
using System.Runtime.InteropServices;
using System.Windows;
using System.Windows.Input;
using System.Windows.Interop;
using System.Windows.Navigation;
using BelreVo.Utilities.Atlas;
using PelvaRio.Helpers;

namespace PelvaRio
{
    public partial class ApplicationView : Window
    {
        /// <summary>
        /// Native call that attaches a named property, holding a handle-sized value, to a window
        /// handle.
        /// </summary>
        [DllImport("user32.dll", EntryPoint = "SetProp", SetLastError = true)]
        static extern bool SetProp(IntPtr hWnd, string lpString, IntPtr hData);

        public ApplicationView()
        {
            InitializeComponent();

            // Loaded runs after layout, so the on-screen clamp in PositionWindow sees the final
            // measured size.
            Loaded += PositionWindow;

            DataContextChanged += ApplicationView_DataContextChanged;
            SourceInitialized += ApplicationView_SourceInitialized;
            StateChanged += ApplicationView_StateChanged;
        }

        /// <summary>
        /// SourceInitialized is the earliest point at which the window has a native handle, which
        /// both SetProp and EnsureVisible need.
        /// </summary>
        private void ApplicationView_SourceInitialized(object sender, EventArgs e)
        {
            // Marks the native window with a named property whose value is 1; the window keeps the
            // property for as long as the handle exists.
            SetProp(new WindowInteropHelper(this).Handle, "FancyZones_DoNotManage",
                new IntPtr(1));

            WindowUtils.EnsureVisible(this);
        }

        private void ApplicationView_DataContextChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            // Non-ApplicationViewModel contexts, including null, leave the style and subscriptions
            // unchanged.
            if (this.DataContext is ApplicationViewModel viewModel)
            {
                viewModel.PropertyChanged += ViewModel_PropertyChanged;
                UpdateWindowResizeMode(viewModel);
            }
        }

        private void ViewModel_PropertyChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e)
        {
            // Only CurrentViewModel changes trigger a restyle; other property changes are ignored.
            if (e.PropertyName == nameof(ApplicationViewModel.CurrentViewModel))
            {
                ApplicationViewModel viewModel = (ApplicationViewModel)sender;
                UpdateWindowResizeMode(viewModel);
            }
        }

        private void UpdateWindowResizeMode(ApplicationViewModel viewModel)
        {
            // For LorraTroViewModel the window uses manual sizing with a fixed minimum of 457x815;
            // every other view uses a fixed-size dialog that sizes itself to its content.
            if (viewModel.CurrentViewModel is LorraTroViewModel)
            {
                // Display browser screen in a larger size
                this.Style = (Style)FindResource("OAuthDialogWindow");
                this.ResizeMode = ResizeMode.CanResizeWithGrip;
                this.SizeToContent = SizeToContent.Manual;
                this.MinWidth = 457;
                this.MinHeight = 815;
                this.Width = 457;
                this.Height = 815;
            }
            else
            {
                // Display smaller dialog-style windows
                this.Style = (Style)FindResource("DialogWindow");
                this.ResizeMode = ResizeMode.NoResize;
                this.SizeToContent = SizeToContent.WidthAndHeight;
            }

            // Runs after the style switch so the padding matches the screen that is now shown.
            UpdateOAuthPadding();
        }
        private void MaximizeWindow_CanExecute(object sender, CanExecuteRoutedEventArgs e)
        {
            e.CanExecute = true;
        }

        private void MaximizeWindow_Executed(object sender, ExecutedRoutedEventArgs e)
        {
            SystemCommands.MaximizeWindow(this);
        }

        private void RestoreWindow_CanExecute(object sender, CanExecuteRoutedEventArgs e)
        {
            e.CanExecute = true;
        }

        private void RestoreWindow_Executed(object sender, ExecutedRoutedEventArgs e)
        {
            SystemCommands.RestoreWindow(this);
        }

        private void CommandBinding_CanExecute(object sender, CanExecuteRoutedEventArgs e)
        {
            e.CanExecute = true;
        }

        private void CommandBinding_Executed(object sender, ExecutedRoutedEventArgs e)
        {
            // The window is closed before the error dialog, so the message never appears on top of
            // this window.
            this.Close();

            // close button was pressed after app timeout or credential error, display login failed message
            if (!ComponentDispatcher.IsThreadModal)
            {
                // The error dialog is shown only when the dispatcher does not report the thread as
                // being in a modal loop.
                CustomDialog.ShowError("Login failed. Please try again or contact BelreVo Support.", false, IntPtr.Zero);
            }
        }

        private void Hyperlink_RequestNavigate(object sender, RequestNavigateEventArgs e)
        {
            // Opens the link's URI with the system's default handler for that kind of address.
            Process.Start(e.Uri.ToString());
        }

        private void PositionWindow(object sender, RoutedEventArgs eventArgs)
        {
            // Window.GetWindow resolves to this window itself here.
            WindowUtils.EnsureVisible(Window.GetWindow(this));

            // Ensure window gets focus
            Activate();
        }

        private void ApplicationView_StateChanged(object sender, EventArgs e)
        {
            // Maximizing or restoring changes the padding rule, so it is recomputed on every state
            // change.
            UpdateOAuthPadding();
        }

        private void UpdateOAuthPadding()
        {
            // Add padding for windows > 457x815 to prevent browser from resizing
            this.Padding = (this.DataContext is ApplicationViewModel viewModel
                && viewModel.CurrentViewModel is LorraTroViewModel
                && WindowState != WindowState.Maximized) ? new Thickness(3) : new Thickness(0);
        }
    }
}
