/*
 * Progress dialog owned by a native parent window. It shows a caption and a progress bar and can
 * offer a Cancel button. Each caption or progress change pumps pending dispatcher work (or the
 * WinForms message loop), so the dialog repaints while the caller keeps the UI thread busy. Update
 * either sets an absolute value or adds the fixed increment. Dispose closes the window.
 */
using System;
using System.Threading;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Interop;
using System.Windows.Threading;
using forms_dll = System.Windows.Forms;
using utils_dll = DMUtilities;

namespace BrataRex
{
    public partial class ProgressBarWindow : IDisposable
    {
        /// <summary>
        /// Path for derived windows: no InitializeComponent, owner, Show or field assignment, so
        /// the increment is 0 and the base Cancelled is false.
        /// </summary>
        protected ProgressBarWindow()
        {
        }

        public ProgressBarWindow(IntPtr parentHandle,
            string captionName = "",
            double incrementalInterval = 10,
            bool useWinFormDoEvents = false,
            bool isCancellable = false,
            bool isHidden = false)
        {
            // Set first because the Caption setter below calls ForceUpdate, which reads this flag.
            _useWinFormDoEvents = useWinFormDoEvents;
            InitializeComponent();

            // Giving the native owner lets CenterOwner place the dialog over the parent handle.
            var helper = new WindowInteropHelper(this) {Owner = parentHandle};
            WindowStartupLocation = WindowStartupLocation.CenterOwner;
            Caption = captionName;
            _incrementalSize = incrementalInterval;

            if (isCancellable)
            {
                _isCancellable = true;
                QAbtnCancel.Visibility = Visibility.Visible;
            }

            if (!isHidden)
            {
                // Unless hidden, the dialog is shown at once.
                Show();
            }
        }

        public string Caption
        {
            get => LblCaption.Content.ToString();
            set
            {
                LblCaption.Content = value;
                ForceUpdate();
            }
        }

        public void EnableCancel()
        {
        }

        public virtual bool IsIndeterminate => false;

        /// <summary>
        /// True only if the window was made cancellable and Cancel was clicked; a click on a
        /// non-cancellable window is never reported.
        /// </summary>
        public virtual bool Cancelled
        {
            get => _isCancellable && _cancelled;
            private set => _cancelled = value;
        }

        public double ProgressLevel
        {
            get => PgbProgress.Value;
            set
            {
                PgbProgress.Value = value;
                ForceUpdate();
            }
        }

        public double IncrementalSize => _incrementalSize;

        /// <summary>
        /// A non-empty description replaces the caption. Any value above -1 is set as is, and the
        /// default -1 adds IncrementalSize. Example: increment 10 at level 30, Update("x") gives
        /// 40; Update("", 0) gives 0 and keeps the caption.
        /// </summary>
        public virtual void Update(string description, double value = -1)
        {
            if (!string.IsNullOrEmpty(description))
            {
                Caption = description;
            }

            if (value > -1)
            {
                ProgressLevel = value;
            }
            else
            {
                ProgressLevel += IncrementalSize;
            }
        }

        /// <summary>
        /// Either the constructor flag or the argument picks the WinForms DoEvents loop; otherwise
        /// the dispatcher frame loop below is used.
        /// </summary>
        protected void ForceUpdate(bool forceWinFormDoEvents = false)
        {
            if (_useWinFormDoEvents | forceWinFormDoEvents)
            {
                forms_dll.Application.DoEvents();
            }
            else
            {
                DoEvents();
            }
        }

        /// <summary>
        /// Pushes a nested dispatcher frame and queues a Background-priority callback that ends it.
        /// The frame returns once the dispatcher reaches that callback, after work of higher
        /// priority such as rendering and input. Errors here are swallowed, so a failed refresh
        /// does not break the progress update.
        /// </summary>
        private static void DoEvents()
        {
            try
            {
                var frame = new DispatcherFrame(true);
                Dispatcher.CurrentDispatcher.BeginInvoke(DispatcherPriority.Background,
                     new SendOrPostCallback(arg =>
                     {
                         if (arg is DispatcherFrame f)
                         {
                             f.Continue = false;
                         }
                     }), frame);
                TryPushFrame(frame);
            }
            catch (Exception)
            {
            }
        }

        [System.Diagnostics.DebuggerStepThrough]
        private static void TryPushFrame(DispatcherFrame frame)
        {
            try
            {
                Dispatcher.PushFrame(frame);
            }
            catch
            {
            }
        }

        public void Dispose()
        {
            Close();
        }

        /// <summary>
        /// Incremental value for the progress bar.
        /// This is only used in VBA and will be replaced by IncrementalSize.
        /// </summary>
        public int Increments { get; set; }

        /// <summary>
        /// Initializes the progress bar with the specified values and displays the form.
        /// This is only used in VBA and will be replaced by the constructor.
        /// </summary>
        /// <param name="progressBar">Deprecated parameter. Provide an empty string.</param>
        /// <param name="vProgressBarLabel">Deprecated parameter. Provide an empty string.</param>
        /// <param name="vIncrements">The initial increment of the progress bar. If not set, defaults to 10.</param>
        /// <param name="vDelay">Deprecated parameter. Provide an empty string.</param>
        /// <param name="vBackColor">Deprecated parameter. Provide an empty string.</param>
        /// <param name="vForeColor">Deprecated parameter. Provide an empty string.</param>
        public void Init(object progressBar = null,
            object vProgressBarLabel = null,
            int vIncrements = 10,
            double vDelay = 0,
            int vBackColor = 0,
            int vForeColor = 0)
        {
        }

        private void QAbtnCancel_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                _cancelled = true;
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// Clears WS_SYSMENU from the native style once loaded, which removes the title-bar system
        /// menu and close button, so the window closes through Dispose or code.
        /// </summary>
        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            try
            {
                var hwnd = new WindowInteropHelper(this).Handle;
                utils_dll.Win.SetWindowLongPtr(hwnd,
                    GWL_STYLE,
                    new IntPtr(utils_dll.Win.GetWindowLongPtr(hwnd, GWL_STYLE).ToInt32() & ~WS_SYSMENU));
            }
            catch (Exception)
            {
            }
        }

        #region private instance fields

        private readonly double _incrementalSize;
        private bool _cancelled;
        private readonly bool _useWinFormDoEvents;
        private readonly bool _isCancellable;

        private const int GWL_STYLE = -16;
        private const int WS_SYSMENU = 0x80000;

        #endregion
    }
}
