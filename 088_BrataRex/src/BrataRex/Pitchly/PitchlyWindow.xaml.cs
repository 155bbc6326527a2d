/*
 * Hosts a browser control in a WPF window where the user picks Pitchly building blocks to insert
 * into a presentation. The constructor builds a view model from the passed services, binds it as
 * DataContext, caps the window size to the screen work area, and wires the view model's Exporting
 * and Exported events to a native progress meter and to closing the window. The browser control is
 * created only after the window has loaded, added to MainDockPanel and handed to the view model's
 * configure command. The static OpenedWindow points at the loaded window until it closes, and the
 * browser control is disposed on close or on dispatcher shutdown.
 */
using System;
using System.Windows;
using System.Windows.Input;
using DMInterfaces.Pitchbook;
using DMInterfaces.Pitchly;
using DMInterfaces.Pitchly.Models;
using BrataRex.Pitchly.ViewModels;
using EvtaTra.Utilities;
using BelreVo.Interop.OfficeProgressMeter;
using BelreVo.Platform.Browser;
using BelreVo.Utilities.OfficeProgressMeter;

namespace BrataRex.Pitchly
{
    /// <summary>
    /// Interaction logic for PitchlyWindow.xaml
    ///
    /// Window for the user to select Pitchly building blocks and insert them into the presentation.
    /// </summary>
    public partial class PitchlyWindow
    {
        /// <summary>
        /// Null until the first Loaded event; once set, a repeated Loaded returns early instead of
        /// adding a second control.
        /// </summary>
        private BrowserControl _pitchlyBrowserControl;
        private readonly IPitchlyViewModel _viewModel;
        private readonly IProgressMeter _progressMeter;

        /// <summary>
        /// Set in the Loaded handler and cleared in OnClosed, so it is null before loading and
        /// after closing.
        /// </summary>
        public static PitchlyWindow OpenedWindow { get; private set; }

        public PitchlyWindow(
            IInsertPitchbookSlidesUrlService insertPitchbookSlidesUrlService, 
            ISlideSizeService slideSizeService,
            ICommand showErrorCommand)
        {
            this.InitializeComponent();

            PitchlyWindow.SetWindowIcon(this);

            this._viewModel = PitchlyWindow.CreateViewModel(insertPitchbookSlidesUrlService, slideSizeService, showErrorCommand);
            this.DataContext = this._viewModel;

            this._progressMeter = new ProgressMeter();

            this.Loaded += this.PitchlyWindow_OnLoaded;
            this.Dispatcher.ShutdownStarted += this.Dispatcher_ShutdownStarted;

            this._viewModel.Exporting += (sender, e) => { this.StartPitchlyProgressMeter(); };
            // The meter is completed on every export, but the window closes only when
            // ExportSucceeded is true, so a failed export leaves the window open.
            this._viewModel.Exported += (sender, e) =>
            {
                this._progressMeter.Complete(false);

                if (e.ExportSucceeded)
                {
                    this.Close();
                }
            };

            // Runs after InitializeComponent, so it compares against any Height and Width that
            // InitializeComponent applied.
            this.EnsureSizeDoesNotExceedAvailableWorkArea();
        }

        private static PitchlyViewModel CreateViewModel(
            IInsertPitchbookSlidesUrlService insertPitchbookSlidesUrlService,
            ISlideSizeService slideSizeService, ICommand showErrorCommand)
        {
            // Each view model gets its own newly created service broker object.
            return new PitchlyViewModel(new BelreVo.Interop.DataService.ServiceBrokerClass(), insertPitchbookSlidesUrlService, slideSizeService, showErrorCommand);
        }

        private static void SetWindowIcon(Window window)
        {
            window.Icon = System.Windows.Media.Imaging.BitmapFrame.Create(new Uri("pack://application:,,,/BrataRex;component/Resources/Images/pitchly.ico", UriKind.RelativeOrAbsolute));
        }

        private void PitchlyWindow_OnLoaded(object sender, RoutedEventArgs e)
        {
            try
            {
                // Set before the early return, so a repeated Loaded still records this window.
                PitchlyWindow.OpenedWindow = this;

                if (this._pitchlyBrowserControl != null)
                {
                    return;
                }

                // The control is added at runtime since docking the control with HWND
                // error when the increasing window size.
                this._pitchlyBrowserControl = new BrowserControl();
                this.MainDockPanel.Children.Add(this._pitchlyBrowserControl);
                // The view model receives the control to configure it; an exception here or while
                // creating the control is logged and not rethrown.
                this._viewModel.ConfigureBrowserCommand.Execute(this._pitchlyBrowserControl);
            } 
            catch (Exception ex)
            {
                Logger.LogError(ex);
            }
        }

        private void EnsureSizeDoesNotExceedAvailableWorkArea()
        {
            // Leaves a 25-unit margin: with a 1080-high work area the height is capped at 1055,
            // while a window already smaller keeps its size.
            double maxHeight = (SystemParameters.WorkArea.Height - 25);
            double maxWidth = (SystemParameters.WorkArea.Width - 25);

            if (this.Height > maxHeight)
            {
                this.Height = maxHeight;
            }

            if (this.Width > maxWidth)
            {
                this.Width = maxWidth;
            }
        }

        protected override void OnClosed(EventArgs e)
        {
            base.OnClosed(e);
            PitchlyWindow.OpenedWindow = null;
            // Unsubscribing removes the dispatcher's reference to this closed window, so shutdown
            // no longer calls into it.
            this.Dispatcher.ShutdownStarted -= this.Dispatcher_ShutdownStarted;
            this._pitchlyBrowserControl?.Dispose();
        }

        /// <summary>
        /// The browser control is disposed when the window closes, or when the dispatcher shuts
        /// down while the window is still open.
        /// </summary>
        private void Dispatcher_ShutdownStarted(object sender, EventArgs e)
        {
            this._pitchlyBrowserControl?.Dispose();
        }

        private void StartPitchlyProgressMeter()
        {
            try
            {
                IntPtr hWnd = new System.Windows.Interop.WindowInteropHelper(this).Handle;
                // The window handle is converted to a 32-bit integer for the meter; any failure is
                // logged and not rethrown, so the Exporting handler never throws.
                this._progressMeter.Start("BelreVo", "Downloading elements from Pitchly", true, hWnd.ToInt32(), false);
            }
            catch (Exception e)
            {
                Logger.LogError("Failed to start progress meter.", e);
            }
        }
    }
}
