/*
 * Entry point of the settings server process. Main exits at once in registration mode and takes a
 * mutex so only one instance runs. It then either handles /resetuser or starts a WCF ServiceHost
 * on a named-pipe endpoint and runs a Windows Forms message loop. LifetimeManager gets End as its
 * termination callback. Main's finally also calls End, and a lock and flag make the second call do
 * nothing.
 */
namespace BelraFen {

    using BelreVo.Utilities.Atlas;
    using BelreVo.Utilities.Atlas.Settings;

    using Environment = System.Environment;
    using DSA = BelreVo.Interop.DataService;

    using System;
    using System.Globalization;
    using System.Linq;
    using System.ServiceModel;
    using System.Threading;
    using System.Windows.Forms;

    static class Program {

        static ServiceHost _serviceHost;
        static bool _haveEnded;
        static object _endLock = new object();

        [STAThread]
        static void Main()
        {
            try
            {
                var startTime = DateTime.Now;

                if (WasLaunchedInRegistrationMode())
                {
                    return;
                }

                Log.OverrideGlobalLoggerSoErrorsGoToClp(); // Must come before mutex insofar as we cannot change level after.

                using (var onlyInstanceMutex = SettingsMutex.ObtainLock())
                {
                    // A null lock means another process holds it.
                    if (onlyInstanceMutex == null)
                    {
                        Log.Info("BelraFen mutex already exists. Exiting to prevent multiple server instances.");
                        return;
                    }

                    // Threads created later default to the invariant culture, so formatting
                    // doesn't depend on the user's locale.
                    CultureInfo.DefaultThreadCurrentCulture = CultureInfo.InvariantCulture;
                    CultureInfo.DefaultThreadCurrentUICulture = CultureInfo.InvariantCulture;

                    // /resetuser finishes here, so no auth dialog, lifetime manager or message
                    // loop is set up.
                    if (ShouldRunInCommandLineMode())
                        return;

                    InitializeAuthDialog();

                    Application.EnableVisualStyles();
                    Application.SetCompatibleTextRenderingDefault(false);

                    try
                    {
                        Timing.LogSettingsTiming(TimingEvent.ClrStartup, Timing.TimeSinceProcessStart(startTime));
                        using (LifetimeManager.Lifetime(End))
                        {
                            using (Timing.NewAtlasAndUsageTimer(TimingEvent.AtlasSettingsServerPreLaunch, "Server startup"))
                            {
                                StartServer();
                            }

                            LogServerStartupTimeSinceProcessStart();

                            if (Config.ShouldShowUI)
                            {
                                // Either Application.Run blocks until End calls Application.Exit,
                                // for example when the lifetime manager finds no clients left.
                                Application.Run(new ServerTempUI());
                            }
                            else
                            {
                                Application.Run(new ApplicationContext());
                            }
                        }
                    }
                    finally
                    {
                        // Also runs when StartServer throws; that exception then goes on to the
                        // outer catch and is logged.
                        End();
                    }
                }
            }
            catch (Exception ex)
            {
                Log.Error("Error during launch of settings server", ex);
            }
        }

        static void LogServerStartupTimeSinceProcessStart()
        {
            try
            {
                double elapsedSecs = Timing.TimeSinceProcessStart();
                Timing.LogSettingsTiming(TimingEvent.AtlasSettingsServerRunning, elapsedSecs);
                var message = String.Format("Time from process start to server running: {0:f2} seconds", elapsedSecs);
                // For example 2.5 seconds is logged as a warning and 1.8 as info.
                if (elapsedSecs > 2)
                {
                    Log.Warn(message);
                }
                else
                {
                    Log.Info(message);
                }
            }
            catch (Exception e)
            {
                Log.Error(e);
            }
        }

        public static void InitializeAuthDialog()
        {
            try
            {
                new DSA.AuthDialogClass().InitializeOnMainThread();
            }
            catch (Exception ex)
            {
                Log.Error("Initialization of Stallone auth dialog failed", ex);
            }
        }

        static bool ShouldRunInCommandLineMode()
        {
            if (Environment.GetCommandLineArgs().Contains("/resetuser", StringComparer.InvariantCultureIgnoreCase))
            {
                // The server is started and left running; returning true makes Main exit after the
                // sleep and release the mutex.
                StartServer();
                OfflineSettingsManager.RestoreDefaults(null); // server clears cache
                Thread.Sleep(10000); // wait for clean up, so it doesn't need external knowledge
                return true;
            }
            return false;
        }

        static bool WasLaunchedInRegistrationMode()
        {
            var args = Environment.GetCommandLineArgs();
            return args.Contains("/regserver", StringComparer.InvariantCultureIgnoreCase) ||
                   args.Contains("/unregserver", StringComparer.InvariantCultureIgnoreCase);
        }

        static void StartServer()
        {
            // A positive DelayStartingServer pauses startup by that amount before anything else.
            if (Config.DelayStartingServer > 0)
            {
                Log.Warn($"Starting AtlasSettings server is delayed by {Config.DelayStartingServer}ms by setting");
                Thread.Sleep(Config.DelayStartingServer);
            }

            SystemEvents.Initialize();

            if (!Config.LaunchWithoutLoad)
            {
                AtlasSettingsServer.AttemptPreload();
            }

            _serviceHost = new ServiceHost(typeof(AtlasSettingsServer));
            // NetNamedPipeBinding only accepts connections from the local machine.
            _serviceHost.AddServiceEndpoint(typeof(IAtlasSettingsServer), new NetNamedPipeBinding(), SettingsConstants.AtlasSettingsServiceEndpoint);

            try
            {
                _serviceHost.Open();
                Log.Info("Service started. Available in following endpoints: " +
                                string.Join(", ", _serviceHost.Description.Endpoints.Select(x => x.ListenUri.AbsoluteUri)));
            }
            catch (Exception ex)
            {
                Log.Error("Failed to open service host", ex);
                // The host is aborted and cleared so StopServer finds nothing to close, and the
                // wrapped exception tells the caller that startup failed.
                if (_serviceHost != null)
                {
                    _serviceHost.Abort();
                    _serviceHost = null;
                }
                throw new Exception("Failed to start the AtlasSettings ServiceHost", ex);
            }
        }

        internal static void End()
        {
            try
            {
                // Makes End run once even when the termination callback and Main's finally both
                // call it.
                lock (_endLock)
                {
                    if (_haveEnded)
                    {
                        return;
                    }
                    StopServer();

                    // Ends the running Application.Run, letting Main leave its using blocks.
                    Application.Exit();
                    _haveEnded = true;
                }
            }
            catch (Exception ex)
            {
                Log.Error(ex);
            }
        }

        internal static void StopServer()
        {
            Log.Info("Service closing");
            if (_serviceHost == null)
            {
                return;
            }
            try
            {
                // If Close throws, Abort is tried and any error from it is ignored; the field is
                // cleared in every case.
                _serviceHost.Close();
            }
            catch (Exception ex)
            {
                Log.Error("Error shutting down the server.", ex);
                try
                {
                    _serviceHost.Abort();
                }
                catch { }
            }
            _serviceHost = null;
        }
    }

    public class DataItem
    {
        public string id;
        public string key;
        public string value;
    }
}
