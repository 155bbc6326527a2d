using System;
using System.Linq;
using System.Threading;
using BelreVo.Utilities.Atlas;

namespace ZalleVia
{
    /// <summary>
    /// The command-line mode is checked before the global logger and mutex are set up. The
    /// re-enabler uses its own mutex, so it can run alongside the tray instance.
    /// </summary>
    static class Program
    {
        /// <summary>
        /// The main entry point for the application.
        /// </summary>
        [STAThread]
        static void Main()
        {
            try
            {
                // Registration switches do no work here and exit without taking the mutex.
                if (WasLaunchedInRegistrationMode())
                {
                    return;
                }
                if (WasLaunchedInReenableMode())
                {
                    using (Mutex mutex = InstanceMutex.ObtainLocalLock("ZalleViaReenabler_IsRunning"))
                    {
                        if (mutex == null)
                        {
                            Log.Info("ZalleVia Re-enabler mutex already exists. Exiting to prevent multiple server instances.");
                            return;
                        }
                        ExcelReenabler.Run();
                    }
                    return;
                }

                Log.OverrideGlobalLoggerSoErrorsGoToClp(new LoggerOptions { LogRepeatedErrors = false, SendCallStackToClp = true});
                using (Mutex mutex = InstanceMutex.ObtainLocalLock("ZalleVia_IsRunning"))
                {
                    if (mutex == null)
                    {
                        Log.Info("ZalleVia mutex already exists. Exiting to prevent multiple server instances.");
                        return;
                    }

                    // The lifetime decision is made before any UI exists, so a quit-now run does
                    // one synchronous pass of checks and never creates the tray.
                    var lifetimeManager = new LifetimeManager();
                    if (lifetimeManager.ShouldQuitNow)
                    {
                        Log.Warn("Configured to check once and quit");
                        // This single pass runs while the instance mutex is still held, so a
                        // second launch cannot overlap it.
                        DisabledAddins.RunAllChecks();
                        return;
                    }

                    var app = new App();
                    app.InitializeComponent();

                    app.TrayIcon.TrayMenu = (App.Current.FindResource(@"ZalleViaMenu") as System.Windows.Controls.Menu);
                    app.TrayIcon.UpdateMenu();
                    app.TrayIcon.Show();

                    // MOVED THE LIFETIME MANAGER START HERE BECAUSE IF IT WAS BEFORE THE APP INSTANTIATION, 
                    // IMMEDIATE (LESS THAN 5 SECOND) EXITS WERE CAUSING PROBLEMS DUE TO THE APP OBJECT NOT YET 
                    // BEING INITIALIZED. 
                    lifetimeManager.Start();
                    InitializeChecking();
                    app.DoAppLogging();
                    app.UploadCrashDumpAutomatically();

                    // start the cloud refresh periodic collection task in a new thread here, since it needs access to the 
                    // app's window_closed event, causing it to fail if called from the constructor. Plus, this keeps that 
                    // thread's call stack from interfering with the log handles contained in the app's constructor, should 
                    // there ever be a need for any log reuse on the cloud refresh thread's call stack.
                    app.StartCloudRefreshDownloaderThread();
                    // Blocks until the app ends, which keeps the instance mutex held for the whole
                    // session.
                    app.Run();
                }
            }
            catch (Exception fatalException)
            {
                Log.Error("Error during launch of ZalleVia", fatalException);
            }
        }

        /// <summary>
        /// Check setup failures are only logged, so the tray still runs even if the event-log
        /// watcher fails.
        /// </summary>
        static void InitializeChecking()
        {
            try
            {
                DisabledAddins.SetCheckState(Settings.ShouldCheckForDisabledAddins);
                EventLogSpyer.Instance();
            }
            catch (Exception exception)
            {
                Log.Error(exception);
            }
        }

        private static bool WasLaunchedInRegistrationMode()
        {
            string[] args = Environment.GetCommandLineArgs();
            return args.Contains(@"/regserver", StringComparer.InvariantCultureIgnoreCase) || 
                   args.Contains(@"/unregserver", StringComparer.InvariantCultureIgnoreCase);
        }

        private static bool WasLaunchedInReenableMode()
        {
            string[] args = Environment.GetCommandLineArgs();
            return args.Contains(@"/reenable=excel", StringComparer.InvariantCultureIgnoreCase);
        }
    }
}
