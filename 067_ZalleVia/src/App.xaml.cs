/*
 * A tray-resident WPF application. Its tray icon is created lazily and rebuilt after disposal, and
 * it opens a single settings window. Menu handlers show an About box, exit the app, or run the
 * external diagnostics tool. Diagnostics run on a background task serialized by _diagnosticsLock,
 * and the tray menu item is disabled while the process runs. The same runner serves the menu, the
 * daily timer started by DoAppLogging and the crash-dump uploader. On exit,
 * DisabledAddins.SetCheckState(false) runs and the tray icon is disposed. Unhandled exceptions are
 * logged at their innermost cause.
 */
using System;
using System.IO;
using System.Reflection;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;
using System.Drawing;
using BelreVo.Utilities.Atlas;
using Microsoft.Win32;
using Application = System.Windows.Application;
using Constants = ZalleVia.Constants;

namespace ZalleVia
{
    public partial class App
    {
        protected override void OnExit(ExitEventArgs e)
        {
            DisabledAddins.SetCheckState(false);
            // The field is nulled after disposal, so a later TrayIcon read builds a fresh icon
            // instead of returning the disposed one.
            _trayIcon?.Dispose();
            _trayIcon = null;
            base.OnExit(e);
        }

        private static void LogMessage(string message)
        {
            Log.Info(message);
        }

        /// <summary>
        /// Walks down to the innermost InnerException, so the logged TargetSite is the method where
        /// the root failure was thrown, not an outer wrapper.
        /// </summary>
        private static void ExceptionHandler(object sender, UnhandledExceptionEventArgs e)
        {
            var exception = (Exception)e.ExceptionObject;
            while (exception.InnerException != null)
            {
                exception = exception.InnerException;
            }

            LogMessage($"Unhandled Exception in {exception.TargetSite}: {exception}");
        }
 
        TrayIconControl _trayIcon;

        private static ZalleViaWindow _zalleViaWindow;

        public static string AboutMenuText = "About BelreVo Add-in Manager";

        /// <summary>
        /// Rebuilds the icon when it is missing or disposed. The double-click and balloon-click
        /// handlers are attached only when the icon is created, so they never stack up on one
        /// instance.
        /// </summary>
        public TrayIconControl TrayIcon
        {
            get
            {
                if (_trayIcon == null  || _trayIcon.IsDisposed)
                {
                    _trayIcon = new TrayIconControl();

                    _trayIcon.DoubleClick += OnTrayIconDoubleClick;
                    _trayIcon.BalloonTipClicked += OnTrayIconDoubleClick;
                }

                return _trayIcon;
            }
        }

        private void OnConfigureManagerClick(object sender, RoutedEventArgs e)
        {
            LaunchSettingsDialog();
        }

        private void OnTrayIconDoubleClick(object sender, EventArgs e)
        {
            LaunchSettingsDialog();
        }

        private static object SettingsWindowLock = new Object();

        /// <summary>
        /// SettingsWindowLock keeps at most one settings window. A second request only focuses the
        /// open window. The Closed handler clears the field under the same lock, so the next
        /// request opens a new window. Failures are logged by message only.
        /// </summary>
        private void LaunchSettingsDialog()
        {
            try
            {
                lock (SettingsWindowLock)
                {
                    if (_zalleViaWindow != null)
                    {
                        _zalleViaWindow.Focus();
                        return;
                    }

                    _zalleViaWindow = new ZalleViaWindow(TrayIcon.Icon);
                    _zalleViaWindow.Closed += (o, e) =>
                    {
                        lock (SettingsWindowLock)
                        {
                            _zalleViaWindow = null;
                        }
                    };
                    _zalleViaWindow.Show();
                }
            }
            catch (Exception ex)
            {
                LogMessage(ex.Message);
            }
        }

        /// <summary>
        /// Hides Application.Current with a typed version, which is null when the running
        /// application is not an App.
        /// </summary>
        public static new App Current => Application.Current as App;

        public static void SetWindowIcon(Icon icon)
        {
            _zalleViaWindow?.SetIcon(icon);
        }

        private void About(object sender, RoutedEventArgs e)
        {
            string message = Constants.AppTitleForDisplay + 
                                   "\r\nVersion " + Assembly.GetExecutingAssembly().GetName().Version + 
                                   "\r\n\r" +
                                   "Detects and and re-enable BelreVo Office addins that Microsoft has disabled" +
                                   "\r\n";

            MessageBox.Show(message, Constants.AppTitleForDisplay);
        }

        private void MenuExit(object sender, RoutedEventArgs e)
        {
            End();
        }

        /// <summary>
        /// Throws when no Application exists. The daily diagnostics timer is disposed first. If a
        /// main window exists, the shutdown mode becomes OnMainWindowClose and closing that window
        /// ends the app; otherwise Shutdown is called directly.
        /// </summary>
        public void End()
        {
            var app = Application.Current;
            if (app == null)
            {
                throw new Exception("Shutdown requested but no Current app");
            }

            Current?.EndDiagnostics();

            if (MainWindow != null)
            {
                app.ShutdownMode = ShutdownMode.OnMainWindowClose;
                MainWindow.Close();
            }
            else
            {
                app.Shutdown();
            }
        }

        private void EndDiagnostics()
        {
            try
            {
                _onceADayTimer?.Dispose();
            }
            catch (Exception err)
            {
                Log.Error(err);
            }
        }

        private void OnSendDiagnosticsReportClick(object sender, RoutedEventArgs e)
        {
            // When uploads are allowed, the tool runs in send mode with a dialog; otherwise it
            // only generates the report locally.
            var arguments = Settings.AllowUploadDiagnostics 
                ? Constants.SendDiagnosticShowDialogArguments 
                : Constants.GenerateDiagnosticArguments;

            RunDiagnostics(arguments);
        }

        private object _diagnosticsLock = new Object();

        private Timer _onceADayTimer;
        /// <summary>
        /// The first run comes 15 minutes after this call and then every 24 hours. The Timer
        /// callback runs on a thread-pool thread, and RunDailyDiagnostics catches and logs its own
        /// errors.
        /// </summary>
        public void DoAppLogging()
        {
            try
            {
                const int oneDay = 24;
                var fireAndForgetTime = TimeSpan.FromHours(oneDay);
                var firstTimeRun = TimeSpan.FromMinutes(15.0);
                _onceADayTimer = new Timer(RunDailyDiagnostics, null, firstTimeRun, fireAndForgetTime);
            }
            catch (Exception e)
            {
                Log.Error("AppLogging couldn't be started", e);
            }
        }

        public void UploadCrashDumpAutomatically()
        {
            try
            {
                if (Settings.DisableAutoUploadDmp)
                {
                    return;
                }

                // Does nothing when DisableAutoUploadDmp is set. Otherwise the uploader gets a
                // callback that runs the diagnostics tool with the auto-upload arguments.
                CrashDumpUploader.Start(() => RunDiagnostics(Constants.SendDiagnosticAutoUpload));
            }
            catch (Exception e)
            {
                Log.Error("upload crash dump failed", e);
            }
        }

        private void RunDailyDiagnostics(object state)
        {
            try
            {
                RunDiagnostics(Constants.AppLoggingDiagnosticArguments);
            }
            catch (Exception e)
            {
                Log.Error("AppLogging failed", e);
            }
        }

        /// <summary>
        /// Returns at once, because the work runs on a task. _diagnosticsLock makes overlapping
        /// requests from the menu, the daily timer and the crash uploader run the tool one at a
        /// time. The task waits for the process to exit. The menu item is disabled before starting
        /// and re-enabled in finally, even when the process fails to start.
        /// </summary>
        private void RunDiagnostics(string commandLineArguments)
        {
            Task.Factory.StartNew(() =>
            {
                lock (_diagnosticsLock)
                {
                    try
                    {
                        TrayIcon.SetDiagnosticsMenuItemEnableState(false);

                        using (var process = new System.Diagnostics.Process())
                        {

                            process.StartInfo.FileName = GetFDSDiagnosticFileName();
                            process.StartInfo.Arguments = commandLineArguments;
                            process.StartInfo.UseShellExecute = false;
                            process.StartInfo.CreateNoWindow = true;
                            process.Start();
                            process.WaitForExit();
                        }
                    }
                    catch (Exception err)
                    {
                        Log.Error("Error during sending Diagnostics Report", err);
                    }
                    finally
                    {
                        TrayIcon.SetDiagnosticsMenuItemEnableState(true);
                    }
                }
            });
        }

        /// <summary>
        /// Chooses the x64 executable only when the Setup key under HKLM holds
        /// EnableWorkstation64Bit equal to 1; a missing key or value (default 0) selects
        /// FDSDiagnostics.exe. Both files are looked up in FileLocations.ProgramDir.
        /// </summary>
        private string GetFDSDiagnosticFileName()
        {
            using (var setupKey = Registry.LocalMachine.OpenSubKey(@"Software\BelreVo\Setup"))
            {
                if (setupKey != null && Convert.ToInt32(setupKey.GetValue("EnableWorkstation64Bit", 0)) == 1)
                {
                    return Path.Combine(FileLocations.ProgramDir, "FDSDiagnostics_x64.exe");
                }
            }

            return Path.Combine(FileLocations.ProgramDir, "FDSDiagnostics.exe");
        }

        public void StartCloudRefreshDownloaderThread()
        {
            try
            {
                CloudRefreshDownloaderThread.Start();
            }
            catch (Exception e)
            {
                Log.Error("Error starting CloudRefreshDownloaderThread", e);
            }
        }
    }
}
