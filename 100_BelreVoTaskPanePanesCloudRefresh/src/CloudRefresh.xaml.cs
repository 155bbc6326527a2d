/*
 * Hosts the embedded browser that shows the cloud refresh web sidebar and registers host functions
 * the page can call under one namespace. Most replies go back to the page by firing registered
 * JavaScript events with a single JSON string; GetAtlasJobs instead fills a ref result. File and
 * folder picks share the _folderPath and _manualFolderPicked state, which decides which output
 * folder the page is told about. Refresh jobs are forwarded to the tray process over a named pipe,
 * and downloaded jobs are found through offline storage so they can be opened or shown in
 * Explorer. The cell reference picker keeps its launch arguments so its close handler can re-read
 * the options and relaunch it.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Pipes;
using System.Linq;
using System.Security;
using System.Security.Permissions;
using System.Windows;
using System.Windows.Controls;
using DMUtilities;
using BelreVo.Interop.Browser;
using BelreVo.Interop.DataService;
using BelreVo.Platform.Browser;
using BelreVo.Platform.Browser.JavascriptRegistration;
using BelreVo.Platform.Browser.Settings;
using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Lib.Controls;
using static BelreVo.TaskPane.Lib.Globals;
using BelreVo.Utilities.Atlas;
using BelreVo.Utilities.Office.Excel;
using Microsoft.Office.Core;
using Microsoft.Win32;
using Newtonsoft.Json;
using ExcelApplication = BelreVo.Utilities.Office.Excel.ExcelApplication;

namespace BelreVo.TaskPane.Panes.CloudRefresh
{
#pragma warning disable CA2213,CA1031
    public partial class CloudRefresh : HostableControl
    {
        /// <summary>
        /// Every Register call and every jsEventCallbackRegistry.Get lookup in this class pairs an
        /// event or function name with this namespace, so both sides must use the same value for a
        /// pushed event to reach the page.
        /// </summary>
        private const string RefreshNamespace = "ALVATEC.CloudRefresh";
        /// <summary>
        /// Output folder reported to the page. It is set from the first picked file, from the
        /// folder picker or from the page's path argument, and cleared by ResetFolderPath.
        /// </summary>
        private string _folderPath;
        /// <summary>
        /// True once the user confirms a folder in the folder picker. While it is true, picking
        /// files no longer replaces _folderPath with the files' directory.
        /// </summary>
        private bool _manualFolderPicked = false;
        /// <summary>
        /// Last set of files chosen in the file dialog. GetFiles reads its first entry to derive
        /// the default folder.
        /// </summary>
        private string[] _files;

        /// <summary>
        /// Resolves the base URL of the web front end that the browser control loads.
        /// </summary>
        private readonly IServiceBroker _serviceBroker = new ServiceBrokerClass();
        private readonly bool ShouldEnableBrowserDisallowedFocusSources;

        /// <summary>
        /// Holds downloaded and failed job records keyed by job id. It answers GetAtlasJobs,
        /// locates files to open or show, and supplies failed jobs for resending.
        /// </summary>
        private readonly CloudRefreshOfflineStorageHelper _offlineStorageHelper = new CloudRefreshOfflineStorageHelper();

        /// <summary>
        /// Milliseconds that NamedPipeClientStream.Connect waits for the tray's pipe. The value is
        /// read once per process from the registry, and 10000 (ten seconds) is used when it is
        /// unset.
        /// </summary>
        private static readonly int _pipeTimeout = RegistryHelper.GetRegistryIntSetting("OfficeIntegration", "CloudRefreshPipeTimeout", 10000);

        // On view of the XLSM File Upload being only a logical installed feature, we need a way to know if it has been enabled for the user.
        // This value is evaluated each time the app is launch at the start the user session so no access should be performed
        // in case this is dynamically changed afterwards in the same session.
        private static readonly bool IsXlsmFeatureActive = AtlasProductValidity.IsAtlasFeatureActive("CloudRefreshXlsm");

        // Affects only the dialog used to select the files, N.B. it doesn't affect the written file extensions or the logic upon receiving also extensions.
        private const string XlsxOnlyFilter = "Excel Files (*.xlsx)|*.xlsx";
        private const string XlsxAndXlsmFilter = "Excel Files (*.xlsx, *.xlsm)|*.xlsx;*.xlsm";
        /// <summary>
        /// Chosen once when the class is initialised, so a feature change during the session does
        /// not alter the dialog filter.
        /// </summary>
        private static readonly string FilePickerFilter = IsXlsmFeatureActive ? XlsxAndXlsmFilter : XlsxOnlyFilter;

        // keep track of this for when the cell ref picker async change
        private Array _lastLaunchCellRefPickerArguments;

        public override string ID => Constants.TabIdCloudRefresh;

        public override string DisplayName => Constants.TabDisplayNameCloudRefresh;

        public CloudRefresh()
        {
            InitializeComponent();

            // Settings for the embedded browser. The URL is the broker's base address for the
            // front end with "sidebar" appended, and the same dictionary feeds all three
            // configuration objects.
            var configParams = new Dictionary<string, object>
            {
                { "TOOLBAR", "" },
                { "HIDE_STATUS_BAR", true },
                { "APP_LOG_STAMP", "CloudRefreshBrowser" },
                { "SIZE_TO_CONTENT", true },
                { "AUTHENTICATION_METHOD", "otp" },
                { "SHARE_COMPONENT_ARGS_WITH_POPUPS", true },
                { "MULTI_PROCESS_MODE", true },
                { "USE_BROWSER_TITLE", true },
                { "URL", _serviceBroker.Url("office-refresh-frontend") + "sidebar" }
            };


            // Registry opt-in. Only when it is set does the browser receive a
            // DISALLOWED_FOCUS_SOURCES entry of "navigation".
            ShouldEnableBrowserDisallowedFocusSources = RegistryHelper.GetRegistryBoolSetting("OfficeIntegration", "EnableBrowserDisallowedFocusSources", false);
            if(ShouldEnableBrowserDisallowedFocusSources)
            {
                configParams.Add("DISALLOWED_FOCUS_SOURCES", "navigation");
            }

            RefreshBrowserControl.LoadSettings(
                new BrowserConfiguration(configParams),
                new CombinedBrowserStateDecorator(configParams),
                new CustomConfiguration(configParams),
                null);

            // we need to register and map the function as the control isn't loaded yet when loading the js functions in web
            RefreshBrowserControl.BrowserWindow.jsPromiseRegistry.RegisterFunction("OpenFilePicker", RefreshNamespace, OpenFilePicker);
            // Events are only registered here and are fired from C# later. GetFiles,
            // SendFolderToWeb and SendCellRefPickerResult fetch them by name and namespace and
            // execute them with one JSON string.
            RefreshBrowserControl.BrowserWindow.jsPromiseRegistry.RegisterEvent("getFiles", RefreshNamespace);
            RefreshBrowserControl.BrowserWindow.jsPromiseRegistry.RegisterFunction("OpenFolderPicker", RefreshNamespace, OpenFolderPicker);
            RefreshBrowserControl.BrowserWindow.jsPromiseRegistry.RegisterEvent("getFolder", RefreshNamespace);
            RefreshBrowserControl.BrowserWindow.jsPromiseRegistry.RegisterFunction("OpenShowInFolder", RefreshNamespace, OpenShowInFolder);
            RefreshBrowserControl.BrowserWindow.jsPromiseRegistry.RegisterFunction("OpenRefreshedFile", RefreshNamespace, OpenRefreshedFile);
            // GetAtlasJobs is the only handler with a ref result parameter, so it answers the call
            // directly; the other functions reply, if at all, through events.
            RefreshBrowserControl.BrowserWindow.jsPromiseRegistry.RegisterFunction("GetAtlasJobs", RefreshNamespace, GetAtlasJobs);
            RefreshBrowserControl.BrowserWindow.jsPromiseRegistry.RegisterFunction("RePollFile", RefreshNamespace, RePollFile);
            RefreshBrowserControl.BrowserWindow.jsPromiseRegistry.RegisterFunction("SendNewFileZalleVia", RefreshNamespace, SendNewFileZalleVia);
            RefreshBrowserControl.BrowserWindow.jsPromiseRegistry.RegisterFunction("ResetFolderPath", RefreshNamespace, ResetFolderPath);

            // cell ref picker
            RefreshBrowserControl.BrowserWindow.jsPromiseRegistry.RegisterFunction("LaunchCellRefPicker", RefreshNamespace, LaunchCellRefPicker);
            RefreshBrowserControl.BrowserWindow.jsPromiseRegistry.RegisterEvent("ReturnCellRefPickerResults", RefreshNamespace);


            // Work that needs the loaded control is deferred to the Loaded handler.
            Loaded += CloudRefresh_OnLoaded;
        }

        private void CloudRefresh_OnLoaded(object sender, RoutedEventArgs e)
        {
            try
            {
                // Hides the notification on the Cloud Refresh button, since the pane is now
                // showing.
                CloudRefreshNotificationEvent.SetCloudRefreshButtonState(CloudRefreshNotificationEvent.CloudRefreshButtonState.OpenTaskPaneMessageHidden);

                // The browser panel stays hidden until the page reports its load has ended, and
                // only then becomes visible.
                RefreshBrowserControl.LoadEnded += (status) => { BrowserPanel.Visibility = Visibility.Visible; };
            }
            catch (Exception ex)
            {
                TPLogger.Error($"Error with {nameof(CloudRefreshNotificationEvent)} in {nameof(CloudRefresh)}.xaml.cs", ex);
            }
        }

        // When the sidebar becomes visible (e.g. user opens the Cloud Refresh task pane), clear the notification indicator.
        public override void OnPaneActiveChanged()
        {
            base.OnPaneActiveChanged();

            if (PaneActive)
            {
                CloudRefreshNotificationEvent.SetCloudRefreshButtonState(CloudRefreshNotificationEvent.CloudRefreshButtonState.OpenTaskPaneMessageHidden);
            }
        }

        private void OpenFilePicker(Array args)
        {
            try
            {
                TPLogger.Info("Opening file browser dialog");
                var openFileDialog = new OpenFileDialog()
                {
                    Multiselect = true,
                    Filter = FilePickerFilter
                };
                var result = openFileDialog.ShowDialog();
                // ShowDialog returns a nullable bool. Cancel or close gives false or null, and
                // then nothing is sent to the page.
                if (result == true)
                {
                    // Stored before GetFiles is called, because GetFiles reads _files[0] to pick
                    // the default folder.
                    _files = openFileDialog.FileNames;
                    GetFiles(openFileDialog.FileNames);
                }
            }
            catch (Exception ex)
            {
                TPLogger.Error("Unable to open file selection dialog", ex);
            }
        }

        private void GetFiles(string[] files)
        {
            try
            {
                TPLogger.Info("Sending files");

                var filesSelectedResult = new List<object>();

                // Unless the user chose a folder explicitly, the output folder follows the first
                // picked file. For example, picking C:\Reports\a.xlsx sets and sends C:\Reports
                // before the files themselves.
                if (!_manualFolderPicked)
                {
                    // select the folder of the first selected file
                    _folderPath = Path.GetDirectoryName(_files[0]);
                    SendFolderToWeb(_folderPath);
                }

                foreach (string file in files)
                {
                    var fileName = Path.GetFileName(file);
                    byte[] data = null;
                    // FileShare.ReadWrite lets the file be read even while another process has it
                    // open for writing.
                    using (FileStream fileStream = new FileStream(file, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
                    {
                        data = new byte[fileStream.Length];
                        fileStream.Read(data, 0, data.Length);
                    }
                    // Each file is sent whole as base64, which takes four characters for every
                    // three bytes of file.
                    var base64File = Convert.ToBase64String(data);

                    filesSelectedResult.Add(new
                    {
                        fileName,
                        base64File,
                    });
                }

                // The page receives one JSON array of { fileName, base64File } objects as the
                // single event argument.
                var eventToRun = RefreshBrowserControl.BrowserWindow.jsEventCallbackRegistry.Get("getFiles", RefreshNamespace);
                var filesSelectedResultSerialized = JsonConvert.SerializeObject(filesSelectedResult.ToArray());
                eventToRun.Execute(new object[] { filesSelectedResultSerialized });

                TPLogger.Info("Selected files to server side");
            }
            catch (Exception ex)
            {
                TPLogger.Info("Failed to send selected files to server side ", ex);
            }
        }

        private void OpenFolderPicker(Array args)
        {
            try
            {
                TPLogger.Info("Opening folder browser dialog");

                // The page may pass a starting path as the first argument. An empty argument array
                // throws, and the catch logs it.
                string pathParameter = args.GetValue(0) as string;


                // Uses Excel's own folder picker through the Office object model rather than a WPF
                // dialog.
                var fileDialog = Lib.Globals.ExcelApplication.GetApp().get_FileDialog(MsoFileDialogType.msoFileDialogFolderPicker);

                // A non-empty path from the page replaces the stored folder, even if the dialog is
                // then cancelled.
                if (!string.IsNullOrEmpty(pathParameter))
                {
                    _folderPath = pathParameter;
                }

                if (!(string.IsNullOrEmpty(_folderPath)))
                {
                    // The trailing backslash makes the dialog open inside the folder rather than
                    // selecting it in its parent.
                    fileDialog.InitialFileName = _folderPath + "\\";
                }

                // FileDialog.Show returns -1 when the user confirms and 0 on cancel. SelectedItems
                // is 1-based, so Item(1) is the chosen folder.
                if (-1 == fileDialog.Show())
                {
                    _folderPath = fileDialog.SelectedItems.Item(1);
                    // Marks the folder as user-chosen so that later file picks keep it.
                    _manualFolderPicked = true;
                    SendFolderToWeb(_folderPath);
                }
            }
            catch (Exception ex)
            {
                TPLogger.Error("Unable to open folder selection picker", ex);
            }
        }

        private void SendFolderToWeb(string path)
        {
            try
            {
                var eventToRun = RefreshBrowserControl.BrowserWindow.jsEventCallbackRegistry.Get("getFolder", RefreshNamespace);
                // The page receives the path together with a canWrite flag, for example {
                // folderPath: "C:\Reports", canWrite: true }.
                var hasWriteAccess = HasWriteAccess(path);
                var json = JsonConvert.SerializeObject(new { folderPath = path, canWrite = hasWriteAccess });

                eventToRun.Execute(new object[] { json });

                TPLogger.Info($"Folder path {path} sent to server side");
            }
            catch (Exception ex)
            {
                TPLogger.Error("Unable to send folder to server", ex);
            }
        }

        /// <summary>
        /// Lets the page undo a manual folder choice, so the next file pick again derives the
        /// folder from the first file.
        /// </summary>
        private void ResetFolderPath(Array args)
        {
            TPLogger.Info("Reset folder path");
            _manualFolderPicked = false;
            _folderPath = null;
        }

        /// <summary>
        /// Answers with a JSON array of the job ids that offline storage lists as downloaded. On
        /// failure, result is left as passed in and the error is logged.
        /// </summary>
        private void GetAtlasJobs(Array args, ref object result)
        {
            try
            {
                string[] jobIds = _offlineStorageHelper.GetDownloadedFiles().Keys.ToArray();
                result = JsonConvert.SerializeObject(jobIds);
            }
            catch (Exception ex)
            {
                TPLogger.Error("Unable to retrieve atlas jobs " + ex);
            }
        }

        private void OpenShowInFolder(Array args)
        {
            var jobId = args.GetValue(0) as string;
            try
            {
                var filePath = GetDownloadedFilePath(jobId);
                // Explorer's /select switch opens the containing folder with the file highlighted.
                // The using block only disposes the returned Process object and does not wait for
                // Explorer.
                var argument = "/select, \"" + filePath + "\"";
                using (System.Diagnostics.Process.Start("explorer.exe", argument))
                {
                }
            }
            catch (Exception ex)
            {
                TPLogger.Error("Unable to open file location", ex);
            }
        }

        private void OpenRefreshedFile(Array args)
        {
            var jobId = args.GetValue(0) as string;
            try
            {
                var filePath = GetDownloadedFilePath(jobId);
                var excel = new ExcelApplication(Lib.Globals.ExcelApplication.GetApp());
                // A workbook is not opened while a cell is being edited; the user is asked to
                // leave edit mode and retry instead.
                if (excel.IsInEditMode)
                {
                    System.Windows.Forms.MessageBox.Show("The source application is busy and cannot respond immediately. Please exit edit mode and try again.", "Edit Mode", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Warning);
                }
                else
                {

                    // If the active workbook is an unsaved, unmodified new Excel workbook, make it modified
                    // so Excel will prompt user to save the existing new workbook before opening another file
                    if (excel.ActiveWorkbook.Saved && excel.ActiveWorkbook.IsNewWorkbook())
                    {
                        excel.ActiveWorkbook.Saved = false;
                    }

                    // msoAutomationSecurityByUI applies the user's own macro security setting to
                    // the opened file.
                    excel.AutomationSecurity = MsoAutomationSecurity.msoAutomationSecurityByUI;
                    excel.OpenWorkbook(filePath);

                    // Brings the newly opened workbook to the front, addressed by the same path
                    // used to open it.
                    excel.ActivateWorkbook(filePath);
                }
            }
            catch (Exception ex)
            {
                // Any failure while opening ends here with a log entry and an error box for the
                // user.
                TPLogger.Error($"File {jobId} cannot be opened", ex);
                System.Windows.Forms.MessageBox.Show("The file could not be opened. Please try again or contact Belrevo Support", "Error Opening File", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error);
            }
        }

        private void RePollFile(Array args)
        {
            var jobId = args.GetValue(0) as string;
            try
            {
                TPLogger.Info($"Repolling {jobId}");

                // Resends the stored record of a failed job through the same pipe path used for
                // new jobs, as a one-element array.
                var filesDownloaded = _offlineStorageHelper.GetFailedFiles()[jobId];
                SendFileInfo(new[] { filesDownloaded });
            }
            catch (Exception ex)
            {
                TPLogger.Error($"Unable to repoll file {jobId}", ex);
            }
        }

        /// <summary>
        /// Writes each job to the tray's named pipe as one line of JSON. The pipe connects on the
        /// first job, so an empty array never connects. Connect timeouts and write errors are not
        /// caught here; both callers catch and log them.
        /// </summary>
        private void SendFileInfo(CloudRefreshFileInfo[] files)
        {
            if (CheckZalleVia())
            {
                // "." is the local machine, and the pipe is write-only from this side.
                using (var pipeClient = new NamedPipeClientStream(".", CloudRefreshDownloaderConstants.PipeName, PipeDirection.Out))
                {
                    using (var sw = new StreamWriter(pipeClient))
                    {
                        foreach (var file in files)
                        {
                            if (!pipeClient.IsConnected)
                            {
                                pipeClient.Connect(_pipeTimeout);
                            }

                            sw.WriteLine(JsonConvert.SerializeObject((file)));
                        }

                        // Flushes before the writer and pipe are disposed, so the buffered lines
                        // reach the tray.
                        sw.Flush();
                        TPLogger.Info("Files sent to ALVATEC Tray");
                    }
                }
            }
            else
            {
                // When the tray process is not running, the jobs are dropped with only a log
                // entry.
                TPLogger.Error("ZalleVia is not running");
            }
        }

        private void SendNewFileZalleVia(Array args)
        {
            try
            {
                TPLogger.Info("Sending to ALVATEC tray");
                var jsonArray = args.GetValue(0) as string;

                // The page sends a JSON array of job records, which is deserialized in one step
                // and forwarded in order.
                var jobs = JsonConvert.DeserializeObject<CloudRefreshFileInfo[]>(jsonArray);
                SendFileInfo(jobs);
            }
            catch (Exception ex)
            {
                TPLogger.Error("Unable to send file to Alvatec Tray ", ex);
            }
        }

        private bool CheckZalleVia()
        {
            try
            {
                // Counts only processes with that name in the current user session. Any error
                // counts as not running.
                return (ProcessThreadingHelper.GetProcessesForCurrentSessionByName("ZalleVia").Length > 0);
            }
            catch (Exception ex)
            {
                TPLogger.Error("Unable to check ALVATEC Tray", ex);
                return false;
            }
        }

        /// <summary>
        /// Returns true only when a write permission for the folder is a subset of the app domain's
        /// permission set. A SecurityException is logged as a warning and reported as no access.
        /// </summary>
        private bool HasWriteAccess(string folderPath)
        {
            try
            {
                var permissionSet = new PermissionSet(PermissionState.None);
                var writePermission = new FileIOPermission(FileIOPermissionAccess.Write, folderPath);
                permissionSet.AddPermission(writePermission);

                if (permissionSet.IsSubsetOf(AppDomain.CurrentDomain.PermissionSet))
                {
                    return true;
                }
                return false;
            }
            catch (SecurityException ex)
            {
                TPLogger.Warn($"Do not have write access to {folderPath}", ex);
                return false;
            }

        }

        /// <summary>
        /// Returns the full path of a downloaded job's file by combining the stored folder and file
        /// name. When the job is unknown or the file is gone from disk, it logs the cause and
        /// returns null.
        /// </summary>
        private string GetDownloadedFilePath(string jobId)
        {
            try
            {
                var fileInfo = _offlineStorageHelper.GetDownloadedFiles()[jobId];

                var filePath = Path.Combine(fileInfo.Path, fileInfo.Name);
                if (!File.Exists(filePath))
                {
                    // Thrown only to reach the shared catch, so a missing file and an unknown job
                    // are handled alike.
                    throw new FileNotFoundException(filePath);
                }

                return filePath;
            }
            catch (Exception ex)
            {
                TPLogger.Error($"File with jobID {jobId} is not downloaded", ex);
                return null;
            }
        }

        /// <summary>
        /// Opens the cell reference picker with the Excel main window as its owner. The result is
        /// sent later from the Closed handler, not returned from this call.
        /// </summary>
        private void LaunchCellRefPicker(Array arguments)
        {
            try
            {
                // Saved first so that CellRefPickerClosed can re-read the options and relaunch
                // with identical arguments.
                _lastLaunchCellRefPickerArguments = arguments;

                var options = BrowserFunctionArgumentsParser.Parse<LaunchCellRefInput>(arguments);
                // When no argument arrives or parsing fails, options is null, and the picker uses
                // single-cell selection with its default title.
                var cellPicker = new SidebarCellRefPicker(options?.UseRangeSelection ?? false);

                if (!String.IsNullOrWhiteSpace(options?.Title))
                {
                    cellPicker.SetTitle(options.Title);
                }

                cellPicker.Closed += CellRefPickerClosed;
                cellPicker.Show(new WindowWrapper(GetExcelWrapper().Hwnd));
            }
            catch (Exception ex)
            {
                Log.Error("Error launching cell ref picker", ex);
            }
        }

        /// <summary>
        /// Returns true only when the address resolves to a range on a sheet other than the active
        /// one. An unresolvable address or an error gives false, so such selections are not
        /// rejected by this check.
        /// </summary>
        private bool IsInOtherWorksheet(string address)
        {
            try
            {
                var range = GetExcelWrapper().SafeGetRange(address);

                return range is null ? false : range.Worksheet != GetExcelWrapper().ActiveWorksheet;
            }
            catch (Exception ex)
            {
                Log.Error(ex);

                return false;
            }
        }

        private void CellRefPickerClosed(object sender, EventArgs e)
        {
            try
            {
                // Closed events from any sender that is not a picker form are ignored.
                if (!(sender is BelreVo.Utilities.Office.CellRefPicker.CellRefPickerForm pickerForm))
                {
                    return;
                }

                // Strips a leading '='; for example, "=Sheet2!$A$1" becomes "Sheet2!$A$1". A null
                // address stays null.
                var selectedAddress = pickerForm.SelectedCellAddress?.TrimStart('=');

                // Options are parsed again from the saved arguments, since the event carries only
                // the form.
                var options = BrowserFunctionArgumentsParser.Parse<LaunchCellRefInput>(_lastLaunchCellRefPickerArguments);
                if (!(options?.AllowCrossWorksheetReferences ?? false) && IsInOtherWorksheet(selectedAddress))
                {
                    // A rejected cross-sheet pick shows a message and reopens the picker with the
                    // same arguments. BeginInvoke runs this after the current close handling
                    // returns, and nothing is sent to the page for this pick.
                    Dispatcher.BeginInvoke((Action)delegate
                    {
                        CustomDialog.ShowMessage("Please select a cell inside the active worksheet.");
                        LaunchCellRefPicker(_lastLaunchCellRefPickerArguments);
                    });
                    return;
                }

                // The page receives the address, the workbook path and the non-empty cell values
                // through the ReturnCellRefPickerResults event.
                var result = new CellRefReturn(GetExcelWrapper(), selectedAddress);

                SendCellRefPickerResult(result);
            }
            catch (Exception ex)
            {
                Log.Error(ex);
            }
        }

        private void SendCellRefPickerResult(CellRefReturn result)
        {
            try
            {
                RefreshBrowserControl.BrowserWindow.jsEventCallbackRegistry.Get("ReturnCellRefPickerResults", RefreshNamespace).Execute(new object[] { JsonConvert.SerializeObject(result) });
            }
            catch (Exception ex)
            {
                Log.Error(ex);
            }
        }

        /// <summary>
        /// Creates a new wrapper around the current Excel application object on every call.
        /// </summary>
        private ExcelApplication GetExcelWrapper()
        {
            return new ExcelApplication(Lib.Globals.ExcelApplication.GetApp());
        }

        /// <summary>
        /// Picker options filled by Json.NET from the first browser argument. Properties missing
        /// from the JSON keep false or null, and Json.NET also matches camelCase names such as
        /// "useRangeSelection".
        /// </summary>
        private class LaunchCellRefInput
        {
            public bool UseRangeSelection { get; set; }
            /// <summary>
            /// When false, CellRefPickerClosed rejects selections that lie on other worksheets.
            /// </summary>
            public bool AllowCrossWorksheetReferences { get; set; }
            public string Title { get; set; }
        }
    }
#pragma warning restore CA2213,CA1031
}
