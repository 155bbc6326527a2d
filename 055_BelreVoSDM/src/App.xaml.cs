/*
 * Starts the application as a single running instance and routes a later launch's arguments to it.
 * Main parses the arguments into CommandLineArgs, logs them and stops on invalid input. The first
 * instance then runs SdmMain, which hooks exception logging and the process-checker event, starts
 * the pipe server, navigates to the requested link and blocks in app.Run. A second instance
 * instead forwards any non-empty arguments over the named pipe and activates the existing process.
 * GlobalStartTime, set in SdmMain, is later read by the main window to log startup time.
 */
namespace BelreVo.SDM {
    using System;
    using System.Linq;
    using System.Windows;

    using BelreVo.SDM.Lib;
    using EvtaTra.Utilities;
    using BelreVo.SDM.Lib.Models;
    using BelreVo.SDM.WPF;
    using BelreVo.SDM.Lib.Utilities;
    using SDMUtilities.Utilities;
    using Application = System.Windows.Application;
    using Process = System.Diagnostics.Process;

    /// <summary>
    /// Interaction logic for App.xaml
    /// </summary>
    public partial class App {
        /// <summary>
        /// Assigned once in Main before SdmMain runs; SdmMain passes it to NavigateSdmLink for the
        /// first navigation.
        /// </summary>
        internal static LinkNavigateEventArgs CommandLineArgs { get; private set; }
        /// <summary>
        /// Set at the start of SdmMain and read by SdmMainWindow.OnLoaded as the start point of the
        /// startup performance entry.
        /// </summary>
        public static DateTime GlobalStartTime;

        private static void SdmMain () {
            try {
                GlobalStartTime = DateTime.Now;
                // The environment instance is disposed when app.Run returns or anything in the
                // block throws.
                using (var sdmProcess = WPF.AppEnvironment.Instance) {

                    var app = new App ();
                    // Both handlers are attached before InitializeComponent and Run, so failures
                    // during startup are logged too; they only log and do not mark the exception
                    // handled.
                    app.DispatcherUnhandledException += AppOnDispatcherUnhandledException;
                    AppDomain.CurrentDomain.UnhandledException += CurrentDomainOnUnhandledException;

                    var authDialog = new BelreVo.Interop.DataService.AuthDialog();
                    authDialog.InitializeOnMainThread();

                    ProcessChecker.ProcessesDetectedNotRunning += OnProcessDetectedNotRunning;

                    app.InitializeComponent();
                    SDMUtilities.Utilities.AppEnvironment.IsStartedNormally = true;

                    SdmPipeServer.Start ();

                    WPF.AppEnvironment.Instance.NavigateSdmLink (CommandLineArgs);

                    app.Run ();
                }
            } catch (Exception ex) {
                Logger.LogError ("App terminated", ex);
            }
        }

        [STAThread]
        public static void Main (string[] args) {
            try {
                CommandLineArgs = new LinkNavigateEventArgs (args);
                // Each argument is followed by a separator, e.g. {"a", "b"} gives "a|b|" and no
                // arguments give "".
                var argString = args.Aggregate ("", (current, arg) => current + arg + "|");
                SDMUtilities.Utilities.AppEnvironment.ExecuteAsync (() => {
                    Logger.LogDebug ("SDM is launched with arguments: " + argString);
                });
                // An invalid launch returns before the singleton check, so it neither starts the
                // app nor forwards anything to a running instance.
                if (!CommandLineArgs.Valid) {
                    Logger.LogWarning ("SDM process was terminated due to invalid command line arguments.");
                    return;
                }
            } catch (Exception ex) {
                Logger.LogError ("Failed to parse commandline args", ex);
                return;
            }
            try {
                // The singleton object stays alive for the whole run of SdmMain and is disposed
                // only after app.Run ends.
                using (var process = new SingletonProcess()) {
                    if (process.IsSingletonProcess) {
                        SdmMain();
                    } else {
                        // A launch without arguments only brings the existing process forward.
                        if (!CommandLineArgs.IsEmptyArgs) {
                            CommandLineArgs.ForwardArgsToNamedPipe();
                        }

                        process.ActivateProcess();
                    }
                }
            } catch (Exception ex) {
                Logger.LogError("Failed to start SDM", ex);
            }
        }

        private static void CurrentDomainOnUnhandledException (object sender, System.UnhandledExceptionEventArgs unhandledExceptionEventArgs) {
            // ExceptionObject is typed as object; if it is not an Exception, null is passed to the
            // logger.
            Logger.LogError ("App terminated", unhandledExceptionEventArgs.ExceptionObject as Exception);
        }

        private static void AppOnDispatcherUnhandledException (object sender, System.Windows.Threading.DispatcherUnhandledExceptionEventArgs dispatcherUnhandledExceptionEventArgs) {
            Logger.LogError ("App terminated", dispatcherUnhandledExceptionEventArgs.Exception);
        }

        public static void OnProcessDetectedNotRunning (object sender, EventArgs eventArgs) {
            try {
                // A preload process ends itself at once here; the return skips StopDetecting
                // because the process is gone.
                if (WPF.AppEnvironment.Instance.IsInPreloadProcess) {
                    Logger.LogInfo("ProcessChecker class detected that the processes are not running anymore. Killing SDM hidden process.");
                    Process.GetCurrentProcess().Kill();
                    return;
                }
                // In a normal session detection is stopped, so this handler is not expected to
                // fire again.
                ProcessChecker.StopDetecting();
            }
            catch (Exception ex) {
                Logger.LogError("Failed to handle the event", ex);
            }
        }
    }
}
