/*
 * Shows a download's progress, size and status, and turns button presses and closing into string
 * commands raised through DownloadAction. Progress calls may come from any thread and are queued
 * onto the window's dispatcher before they touch controls. On a completed status the window either
 * enables Open or, when asked to open automatically, requests the open and closes itself. Closing
 * raises "tryReleaseObject" and then "cancel".
 */
using BelreVo.Interop.Browser;
using System;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Shapes;
using System.Windows.Threading;

namespace BelreVo.Platform.Browser {
    public partial class DownloadProgressWindow : Window {

        /// <summary>
        /// Status and byte count from construction time, applied once the window has loaded and its
        /// controls exist.
        /// </summary>
        private readonly ulong _bytesDownloadedOnLoaded;
        private readonly DownloadStatus _statusOnLoaded;
        /// <summary>
        /// Total size used for the "of" text and the bar. A value of 0 means the size is unknown
        /// and the bar is not moved.
        /// </summary>
        private readonly ulong? _downloadSize;
        private readonly bool _openAutomatically;
        private readonly string _filenameForUi;

        /// <summary>
        /// Invoked directly with no null check, so a handler must be attached before any button is
        /// pressed or the window closes.
        /// </summary>
        public event EventHandler<DownloaderActionEventArgs> DownloadAction;

        public DownloadProgressWindow(ulong size, ulong bytesDownloaded, string filename, DownloadStatus status, bool openFileAutomatically) {
            _downloadSize = size;
            _filenameForUi = System.IO.Path.GetFileName(filename);
            _openAutomatically = openFileAutomatically;
            this._bytesDownloadedOnLoaded = bytesDownloaded;
            this._statusOnLoaded = status;
            Closed += DownloadProgressWindow_Closed;
            InitializeComponent();
        }

        /// <summary>
        /// Runs from the Closed event. OnClosed below raises "tryReleaseObject" before
        /// base.OnClosed fires this handler, so listeners get that first and "cancel" second.
        /// </summary>
        void DownloadProgressWindow_Closed(object sender, EventArgs e) {
            DownloadAction(this, new DownloaderActionEventArgs("cancel"));
        }

        protected override void OnClosed(EventArgs e) {
            DownloadAction(this, new DownloaderActionEventArgs("tryReleaseObject"));
            base.OnClosed(e);
        }

        private void Window_Loaded(object sender, RoutedEventArgs e) {
            // Resets the bar before the initial status is applied. A status that is not complete
            // only moves the bar when the size is known.
            this.Progress.SetValue(ProgressBar.ValueProperty, 0.0);
            this.UpdateDialog(_statusOnLoaded, _bytesDownloadedOnLoaded);
        }

        private void CancelButton_Click(object sender, RoutedEventArgs e) {
            DownloadAction(this, new DownloaderActionEventArgs("cancel"));            
        }

        private void OpenButton_Click(object sender, RoutedEventArgs e) {
            this.OpenFileAndCloseDialog();
        }

        private void CloseButton_Click(object sender, RoutedEventArgs e) {
            Close();
        }

        private delegate void UpdateDownloadDelegate(DownloadStatus status, ulong bytesDownloaded);

        /// <summary>
        /// BeginInvoke queues UpdateDialog on the UI thread and returns at once, so download
        /// callbacks never touch controls directly.
        /// </summary>
        public void DownloadCompleted(DownloadStatus status, ulong bytesDownloaded) {
            this.Dispatcher.BeginInvoke(new UpdateDownloadDelegate(this.UpdateDialog), DispatcherPriority.Normal, new object[] { status, bytesDownloaded });
        }
        
        public void ReceivedData(DownloadStatus status, ulong bytesDownloaded) {
            this.Dispatcher.BeginInvoke(new UpdateDownloadDelegate(this.UpdateDialog), DispatcherPriority.Normal, new object[] { status, bytesDownloaded });
        }

        
        /// <summary>
        /// With auto-open set, a completed status requests the open and closes the window in the
        /// same update.
        /// </summary>
        private void UpdateDialog(DownloadStatus status, ulong bytesDownloaded) {
            this.UpdateUI(status, bytesDownloaded);
            if (status == DownloadStatus.DLS_COMPLETE && _openAutomatically) {
                OpenFileAndCloseDialog();
            }
        }

        /// <summary>
        /// Tries divisors from 1024^4 down to 1 and uses the first one the value exceeds. For
        /// example, 1536 exceeds 1024 but not 1024^2, so it prints "1.50 KB". Exactly 1024 skips KB
        /// and prints "1024.00 Bytes". Zero exceeds no divisor and falls through to "0 Bytes".
        /// </summary>
        private string FormatBytes(ulong bytes) {
            string[] Suffix = { "TB", "GB", "MB", "KB", "Bytes" };
            ulong max = (ulong)Math.Pow(1024, Suffix.Length - 1);
            foreach (string suffix in Suffix) {
                if (bytes > max)
                    return string.Format("{0:##.00} {1}", decimal.Divide(bytes, max), suffix);
                max /= 1024;
            }
            return "0 Bytes";
        }

        /// <summary>
        /// Handles the UI aspect of updating the download progress
        /// </summary>
        private void UpdateProgress(ulong bytesDownloaded) {
            StringBuilder progressText = new StringBuilder("Downloaded ");
            progressText.Append(this.FormatBytes(bytesDownloaded));
            if (this._downloadSize != null && this._downloadSize.Value > 0) {
                progressText.Append(" of ");
                progressText.Append(this.FormatBytes(this._downloadSize.Value));
                // For example, 512 of 2048 bytes gives 25. The clamp keeps the bar in 0 to 100
                // when more bytes arrive than the stated size.
                double percentDownloaded = (double)bytesDownloaded / this._downloadSize.Value  * 100;
                this.Progress.SetValue(ProgressBar.ValueProperty, Math.Max(0, Math.Min(100, percentDownloaded)));
            }
            this.DownloadProgress.Text = progressText.ToString();
        }

        // Do any UI updates that are related to setting the state
        private void UpdateUI(DownloadStatus status, ulong bytesDownloaded) {
            UpdateProgress(bytesDownloaded);
            StringBuilder status_text = new StringBuilder(this._filenameForUi + " - ");
            switch (status) {
                case DownloadStatus.DLS_IN_PROGRESS:
                    this.CancelButton.IsEnabled = true;
                    this.OpenButton.IsEnabled = false;
                    status_text.Append("Download In Progress");
                    break;
                case DownloadStatus.DLS_PENDING:
                    this.CancelButton.IsEnabled = true;
                    this.OpenButton.IsEnabled = false;
                    status_text.Append("Download Pending");
                    break;
                case DownloadStatus.DLS_COMPLETE:
                    this.Progress.SetValue(ProgressBar.ValueProperty, (double)100);
                    this.CancelButton.Visibility = Visibility.Collapsed;
                    this.CloseButton.Visibility = Visibility.Visible;
                    this.OpenButton.IsEnabled = true;
                    status_text.Append("Download Succeeded");
                    break;
                case DownloadStatus.DLS_FAILED:
                    this.CancelButton.Visibility = Visibility.Collapsed;
                    this.CloseButton.Visibility = Visibility.Visible;
                    this.OpenButton.IsEnabled = false;
                    status_text.Append("Download Failed");
                    break;
                case DownloadStatus.DLS_CANCELED:
                    this.CancelButton.Visibility = Visibility.Collapsed;
                    this.CloseButton.Visibility = Visibility.Visible;
                    this.OpenButton.IsEnabled = false;
                    status_text.Append("Download Canceled");
                    break;
            }
            this.DownloadName.Text = status_text.ToString();
        }

        /// <summary>
        /// The open request is raised first. The close is only queued, so it happens after the
        /// current handler returns.
        /// </summary>
        private void OpenFileAndCloseDialog() {
            OpenDownloadedFile();
            this.closeDialog();
        }

        // Ask for the downloaded file to be opened
        private void OpenDownloadedFile() {
            DownloadAction(this, new DownloaderActionEventArgs("open"));
        }

        // Close the dialog window
        public void closeDialog() {
            // Queues Close on the dispatcher, so this can be called from any thread, and the
            // window does not close in the middle of the caller's work.
            this.Dispatcher.BeginInvoke(new System.Action(Close));
        }
    }
}
