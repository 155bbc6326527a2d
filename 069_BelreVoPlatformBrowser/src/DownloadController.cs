/*
 * Drives one download from a COM downloader: it picks the target path, asks the user what to do
 * when a file picker is wanted, shows a progress window, and raises Finished once the downloader
 * reports a final status. The constructor sets a default path, reads the download id and registers
 * the instance as the downloader's event sink. SetFilename then chooses between a direct save, an
 * automatic open from the downloader's temp folder, or a Save/Open/Cancel dialog. Sink callbacks
 * update the progress window and finish the download. _shouldUseFilePicker decides whether the
 * downloader is released on finish or later by the progress window.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Runtime.InteropServices;
using System.Runtime.InteropServices.ComTypes;
using System.Text;
using System.Threading.Tasks;
using System.Windows;
using BelreVo.Interop.Browser;
using Microsoft.Win32;
using BelreVo.Utilities.Atlas;

namespace BelreVo.Platform.Browser
{
    public class DownloadController : _IDownloaderEvents
    {
        public event EventHandler<DownloadEventArgs> Finished;

        /// <summary>
        /// Event connection point of the downloader. It is null when the downloader offers none or
        /// the lookup fails, and it is cleared in releaseComObjects.
        /// </summary>
        private IConnectionPoint connectionPoint;
        /// <summary>
        /// Cookie returned by Advise and needed for Unadvise; it stays 0 when Advise was never
        /// reached.
        /// </summary>
        private readonly int sinkCookie;
        /// <summary>
        /// Null until a progress window is shown, so each sink callback checks it first.
        /// </summary>
        private DownloadProgressWindow downloadWindow;
        /// <summary>
        /// Matched by exact string against FileUtils.GetFileExtension of the target in
        /// ShouldAutoLaunch.
        /// </summary>
        private readonly List<string> autoLaunchExtensions;
        private IDownloader downloader;
        private readonly uint _downloadId;
        /// <summary>
        /// Null until SetFilename runs. False means a direct save and makes releaseComObjects
        /// release the downloader; any other value leaves that release to the progress window's
        /// tryReleaseObject.
        /// </summary>
        private bool? _shouldUseFilePicker;

        public DownloadController(IDownloader downloader, List<string> autoLaunchExtensions, string filenameFromServer)
        {
            this.downloader = downloader;
            this.autoLaunchExtensions = autoLaunchExtensions;
            // Keeps the server's name as given, with no unique-name step, so the extension check
            // and the dialog see that name. A bare name lands in the Downloads folder.
            SetFileInfo(filenameFromServer, false);
            this.downloader.GetDownloadId(out _downloadId);
            downloadWindow = null;

            //Subscribe to dowload events
            IConnectionPointContainer webBrowserCPC = this.downloader as IConnectionPointContainer;
            // A COMException while finding the connection point or advising is swallowed. The
            // instance is then not a sink, and downloader events do not reach it.
            try
            {
                Guid theUID = typeof(_IDownloaderEvents).GUID;
                if (webBrowserCPC != null) webBrowserCPC.FindConnectionPoint(ref theUID, out connectionPoint);
                if (connectionPoint != null)
                {
                    connectionPoint.Advise(this, out sinkCookie);
                }
            }
            catch (System.Runtime.InteropServices.COMException)
            {
            }
        }

        /// <summary>
        /// Reads the final byte count for the window, then lets UpdateDownload raise Finished when
        /// the status is final.
        /// </summary>
        public void DownloadCompleted(DownloadStatus status)
        {
            ulong bytesDownloaded;
            downloader.GetBytesDownloaded(out bytesDownloaded);

            if (downloadWindow != null) downloadWindow.DownloadCompleted(status, bytesDownloaded);
            UpdateDownload(status);
        }

        /// <summary>
        /// The status is read fresh on each data callback; if it is already final, this call
        /// finishes the download too.
        /// </summary>
        public void ReceivedData(ulong bytesDownloaded)
        {
            DownloadStatus downloadStatus = new DownloadStatus();
            downloader.GetDownloadStatus(out downloadStatus);

            if (downloadWindow != null) downloadWindow.ReceivedData(downloadStatus, bytesDownloaded);
            UpdateDownload(downloadStatus);
        }

        /// <summary>
        /// Closes any progress window and finishes with DOWNLOAD_CANCELLED.
        /// </summary>
        public void DownloadCanceled()
        {
            if (downloadWindow != null) downloadWindow.closeDialog();
            UpdateDownload(DownloadStatus.DOWNLOAD_CANCELLED);
        }

        /// <summary>
        /// Expands environment variables and puts a name with no directory part, such as
        /// report.pdf, under the user profile's Downloads folder. By default it asks FileUtils for
        /// a unique name. Any exception is logged, and downloadFileInfo keeps its previous value,
        /// which is null on the first call.
        /// </summary>
        private void SetFileInfo(string fileName, bool useUniqueFilename = true)
        {
            try
            {
                string expandedFileName = Environment.ExpandEnvironmentVariables(fileName);

                if (IsFilePathNotSpecified(expandedFileName))
                {
                    string userProfile = Environment.GetFolderPath(Environment.SpecialFolder.UserProfile);
                    expandedFileName = Path.Combine(Path.Combine(userProfile, "Downloads"), expandedFileName);
                }

                if (useUniqueFilename)
                {
                    downloadFileInfo = new FileInfo(FileUtils.GetUniqueFileName(expandedFileName));
                }
                else
                {
                    downloadFileInfo = new FileInfo(expandedFileName);
                }
            }
            catch (Exception ex)
            {
                Log.Error("Error setting the filename", ex);
            }
        }

        /// <summary>
        /// Every status other than in-progress and not-started counts as final, cancellation
        /// included.
        /// </summary>
        private bool IsDownloadComplete(DownloadStatus status)
        {
            return status != DownloadStatus.DOWNLOAD_INPROGRESS && status != DownloadStatus.DOWNLOAD_NOT_STARTED;
        }

        private bool IsFilePathNotSpecified(string fileName)
        {
            return Path.GetDirectoryName(fileName) == string.Empty;
        }

        /// <summary>
        /// Raises Finished before releasing COM objects; an exception from a Finished handler is
        /// logged and skips the release.
        /// </summary>
        private void UpdateDownload(DownloadStatus status)
        {
            if (IsDownloadComplete(status))
            {
                try
                {
                    this.DownloadFinished(this, new DownloadEventArgs(downloadFileInfo.FullName, status, _downloadId));
                    releaseComObjects();
                }
                catch (Exception ex)
                {
                    Log.Error("Error creating the download finished event", ex);
                }
            }
        }

        /// <summary>
        /// Current target file, replaced by SetFileInfo and by the Save As choice.
        /// </summary>
        private FileInfo downloadFileInfo;

        /// <summary>
        /// Entry point after construction. With the picker off, the file is saved directly under a
        /// unique name. With it on, a listed extension opens automatically; otherwise a dialog
        /// offers Save, Open or Cancel, and any other selection leaves the download as it is.
        /// </summary>
        public void SetFilename(string fileName, bool shouldUseFilePicker)
        {
            _shouldUseFilePicker = shouldUseFilePicker;
            if (_shouldUseFilePicker == false)
            {
                SetFileInfo(fileName);
                try
                {
                    downloader.SetFilename(downloadFileInfo.FullName, true);
                }
                catch (Exception ex)
                {
                    Log.Error("Error setting the filename", ex);
                }
            }
            else if (ShouldAutoLaunch())
            {
                DownloadAndLaunchFile();
            }
            else
            {
                DownloadDialog pickDownloadAction = new DownloadDialog(downloadFileInfo.FullName);
                pickDownloadAction.WindowStartupLocation = WindowStartupLocation.CenterScreen;
                pickDownloadAction.ShowDialog();

                switch (pickDownloadAction.selection)
                {
                    case DownloadAction.SAVE:
                        {
                            ShowSaveAsDialog();
                            break;
                        }
                    case DownloadAction.OPEN:
                        {
                            DownloadAndLaunchFile();
                            break;
                        }
                    case DownloadAction.CANCEL:
                        {
                            CancelDownload();
                            break;
                        }
                }
            }
        }

        /// <summary>
        /// Does nothing once the downloader has been released. For an extension x the filter reads
        /// "X Files|*.x|All Files|*.*", and without one it is just All Files. Closing the dialog
        /// without saving cancels the download.
        /// </summary>
        private void ShowSaveAsDialog()
        {
            if (downloader != null)
            {
                SaveFileDialog dialog = new SaveFileDialog();

                dialog.FileName = downloadFileInfo.FullName;
                string fileExtension = FileUtils.GetFileExtension(downloadFileInfo.FullName);

                dialog.AddExtension = !string.IsNullOrEmpty(fileExtension);

                StringBuilder filter = new StringBuilder();
                if (!string.IsNullOrEmpty(fileExtension))
                {
                    dialog.DefaultExt = fileExtension;

                    filter.Append(fileExtension.ToUpper());
                    filter.Append(" Files|*.");
                    filter.Append(fileExtension);
                    filter.Append("|");
                }

                filter.Append("All Files|*.*");

                dialog.Filter = filter.ToString();
                dialog.RestoreDirectory = true;

                if (dialog.ShowDialog() == true)
                {
                    downloadFileInfo = new FileInfo(dialog.FileName);
                    downloader.SetFilename(downloadFileInfo.FullName, true);
                    // Tells the progress window not to open the file afterwards.
                    ShowDownloadProgressWindow(false);
                }
                else
                {
                    CancelDownload();
                }
            }
        }

        private bool ShouldAutoLaunch()
        {
            return autoLaunchExtensions.Contains(FileUtils.GetFileExtension(downloadFileInfo.FullName));
        }

        /// <summary>
        /// Compared with the lowercased FileInfo.Extension, so the entries carry their leading dot.
        /// </summary>
        private static readonly HashSet<string> excelFileExtensions = new HashSet<string>
        {
            ".xlsx", ".xlsm", ".xlsb", ".xltx", ".xltm", ".xls", ".xlt", ".xlw", ".xlr",
                ".csv"
        };

        /// <summary>
        /// Saves into the downloader's temp folder and keeps the full path within 259 characters.
        /// With a 100-character folder, 259 − 101 = 158 characters remain, so a 200-character name
        /// ending in .xlsx is cut to its first 153 characters plus .xlsx. When the extension alone
        /// would not fit, the user is told and the download is cancelled.
        /// </summary>
        private void DownloadAndLaunchFile()
        {
            downloader.GetHtmlTempDir(out string path);

            string downloadPath;
            int maxFilenameAllowed = 259 - (path.Length + 1);
            if (maxFilenameAllowed <= downloadFileInfo.Extension.Length)
            {
                MessageBox.Show(
                    "File Path is too long. Try to shorten the path.",
                    "BelreVo RT",
                    MessageBoxButton.OK,
                    MessageBoxImage.Hand);
                CancelDownload();
                return;
            }

            if (downloadFileInfo.Name.Length > maxFilenameAllowed)
            {
                string newFileName = downloadFileInfo.Name.Substring(0, maxFilenameAllowed - downloadFileInfo.Extension.Length) + downloadFileInfo.Extension;
                downloadPath = Path.Combine(path, newFileName);
            }
            else
            {
                downloadPath = Path.Combine(path, downloadFileInfo.Name);
            }

            // Goes through the unique-name step, so the final name may differ from downloadPath.
            SetFileInfo(downloadPath);

            // Cancels the download if the temp folder cannot be created.
            if (FileUtils.CreateDirectory(path))
            {
                downloader.SetFilename(downloadFileInfo.FullName, true);
                ShowDownloadProgressWindow(true);
            }
            else
            {
                CancelDownload();
            }
        }

        /// <summary>
        /// Passes this controller as the sender, whatever sender was given.
        /// </summary>
        private void DownloadFinished(object sender, DownloadEventArgs e)
        {
            if (Finished != null)
            {
                Finished(this, e);
            }
        }

        /// <summary>
        /// Seeds the window with the current size, byte count and status, and routes its actions to
        /// DownloadControl.
        /// </summary>
        private void ShowDownloadProgressWindow(bool openFile)
        {
            if (downloader == null)
            {
                return;
            }

            ulong fileSize;
            downloader.GetFileSize(out fileSize);

            ulong bytesDownloaded;
            downloader.GetBytesDownloaded(out bytesDownloaded);

            DownloadStatus progress = new DownloadStatus();
            downloader.GetDownloadStatus(out progress);
            downloadWindow = new DownloadProgressWindow(fileSize, bytesDownloaded, downloadFileInfo.FullName, progress, openFile);
            downloadWindow.DownloadAction += this.DownloadControl;
            downloadWindow.Show();
        }

        private void CancelDownload()
        {
            if (downloader != null)
            {
                downloader.CancelDownload(false);
            }
        }

        /// <summary>
        /// COM errors from Unadvise are ignored, so the connection point is still released. The
        /// downloader itself is released here only when the picker flag is false.
        /// </summary>
        private void releaseComObjects()
        {
            try
            {
                if (connectionPoint != null)
                {
                    connectionPoint.Unadvise(sinkCookie);
                }
            }
            catch (System.Runtime.InteropServices.COMException)
            {
            }

            if (connectionPoint != null)
            {
                Marshal.FinalReleaseComObject(connectionPoint);
            }
            connectionPoint = null;

            if (_shouldUseFilePicker == false)
            {
                Marshal.FinalReleaseComObject(downloader);
                downloader = null;
            }
        }

        private void OpenFileOptions(string op)
        {
            switch (op)
            {
                case "open":
                    OpenFile();
                    break;
                case "openLocation":
                    openFileLocation();
                    break;
            }
        }

        /// <summary>
        /// Handles actions raised by the progress window and ignores unrecognised operations.
        /// tryReleaseObject releases the downloader only when the picker flag is true or unset,
        /// which are the cases releaseComObjects skips.
        /// </summary>
        public void DownloadControl(object sender, DownloaderActionEventArgs e)
        {
            switch (e.Operation)
            {
                case "open":
                    OpenFile();
                    break;
                case "cancel":
                    CancelDownload();
                    break;
                case "tryReleaseObject":
                    if (_shouldUseFilePicker != false)
                    {
                        Marshal.FinalReleaseComObject(downloader);
                        downloader = null;
                    }
                    break;
            }
        }

        /// <summary>
        /// Asks Explorer to open the folder with the file selected; start failures are shown to the
        /// user rather than thrown.
        /// </summary>
        private void openFileLocation()
        {
            if (!downloadFileInfo.Exists)
            {
                MessageBox.Show(
                    "An error has occurred trying to open this file: the file does not exist.",
                    "BelreVo RT",
                    MessageBoxButton.OK,
                    MessageBoxImage.Hand);
                return;
            }

            Process fileLocation = new Process();
            try
            {
                //reveal the file in explorer
                fileLocation = Process.Start("explorer.exe", string.Format("/select, \"{0}\"", downloadFileInfo.FullName));
            }
            catch (Exception ex)
            {
                MessageBox.Show(
                    "An error has occurred trying to open this file location: " + ex.Message,
                    "BelreVo RT",
                    MessageBoxButton.OK,
                    MessageBoxImage.Hand);
            }
        }

        /// <summary>
        /// Shows an error if the file is missing. When this process is Excel and the file has an
        /// Excel-type extension, Process.Start runs on a separate Task, so the calling thread does
        /// not wait on it and any start error stays on that task. Otherwise the file starts inline
        /// and errors propagate.
        /// </summary>
        private void OpenFile()
        {
            if (!downloadFileInfo.Exists)
            {
                MessageBox.Show(
                    "An error has occurred trying to open this file: the file does not exist.",
                    "BelreVo RT",
                    MessageBoxButton.OK,
                    MessageBoxImage.Hand);
                return;
            }

            bool isExcelProcess = Process.GetCurrentProcess().ProcessName.ToUpperInvariant() == "EXCEL";

            Process fileProcess = new Process();
            fileProcess.StartInfo.FileName = downloadFileInfo.FullName;

            if (isExcelProcess && excelFileExtensions.Contains(downloadFileInfo.Extension.ToLowerInvariant()))
            {
                var task = new Task(() => fileProcess.Start());
                task.Start();
            }
            else
            {
                fileProcess.Start();
            }
        }
    }
}
