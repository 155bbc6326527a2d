using BelreVo.Utilities.Atlas.Settings;
using System;
using System.Diagnostics;
using System.IO;
using System.Threading;

namespace BelreVo.Utilities.Atlas.Settings
{
    /// <summary>
    /// Makes sure exactly one reachable server process exists in the current session, launching one
    /// if none is found.
    /// </summary>
    internal static class ServerManager
    {
        private const string BelraFenProcessName = "BelraFen";

        // This is intentionally kept as a field to reduce the chatter if we have to repeatedly check
        // if the server is alive. The mutex check failure is logged at most once per process.
        private static bool _haveLoggedFastCheckError = false;

        /// <summary>
        /// Returns once a ping succeeds. Throws if the server file is missing, the process exits,
        /// it never answers, or several processes persist.
        /// </summary>
        internal static void EnsureServerIsRunning()
        {
            // the fast mutex check establishes whether server is initialized. The (slower) proxy
            // connect check establishes whether server actually running and responding
            if (FastCheckShowsServerRunning())
                return;

            // wait between process checks
            int sleep = ClientConfig.TimeBetweenProcessChecks;

            bool launchFailed;
            // Only the multiple-process case counts down. Cases 0 and 1 either succeed or throw,
            // so they end the loop on their own.
            var retryCount = ClientConfig.NumberOfProcessChecks;
            do
            {
                launchFailed = false;
                // Only the current session is searched, matching the per-session pipe and mutex.
                var processes = ProcessHelper.GetProcessesForCurrentSessionByName(BelraFenProcessName);
                switch (processes.Length)
                {
                    // Start new server process
                    case 0:
                        Log.Debug("Attempting to start server");
                        StartServer();
                        break;

                    // Attempt to connect to the server
                    case 1:
                        Log.Debug("One server running--will attempt to connect");
                        WaitForConnection(processes[0]);
                        break;

                    // If we're already connected to a server, we're done, otherwise we delay and try again
                    default:
                        Log.Debug("Multiple servers running");
                        // Several processes may exist only briefly. If one of them answers a ping,
                        // that is enough and the loop ends.
                        if (!SafeServerCheck())
                        {
                            if (--retryCount <= 0)
                                throw new Exception("Multiple BelraFen processes detected");
                            Thread.Sleep(sleep);
                            launchFailed = true;
                        }
                        break;
                }
                // Release the process handles.
                foreach (var process in processes)
                {
                    process.Dispose();
                }
            }
            while (launchFailed);
        }

        //------------------
        // SERVER MANAGEMENT
        //------------------

        // Check quickly whether the server mutex is held and the server responds. Returns false if the check
        // fails; the caller then enters the slower process loop.
        private static bool FastCheckShowsServerRunning()
        {
            // Short-circuit order matters: the registry switch first, then the cheap mutex probe,
            // and a ping only when the mutex is held. Any exception means false, and it is logged
            // at most once per process.
            try
            {
                return
                    !ClientConfig.DontUseFastServerCheck &&
                    SettingsMutex.IsServerMutexHeld() &&
                    SafeServerCheck();
            }
            catch (Exception e)
            {
                // We want to log the exception once per process but the mutex check can be called repeatedly,
                // so we use a member variable to suppress future errors. Use Error because we don't expect
                // this API to ever fail.
                if (!_haveLoggedFastCheckError)
                {
                    Log.Error("Mutex-based fast server check failed.", e);
                    _haveLoggedFastCheckError = true;
                }
                return false;
            }
        }

        private static bool IsRunning(string procName)
        {
            return ProcessHelper.ProcessExistsInCurrentSession(procName);
        }

        private static void StartServer()
        {
            // Stop is reached only when launch and first ping both succeed, so only successful
            // starts are timed.
            var fileTiming = Timing.NewAtlasAndUsageTimer(TimingEvent.StartServerFromClient, "AtlasSettings server start");

            // Launch server
            var serverFile = GetServerShimFilename();
            if (!File.Exists(serverFile))
            {
                throw new ApplicationException("Could not locate settings server: " + serverFile);
            }
            using (var serverProcess = Process.Start(serverFile))
            {
                if (serverProcess == null || serverProcess.HasExited)
                {
                    throw new Exception("Process.Start failure.  Process " + (serverProcess == null ? "is null" : "has exited"));
                }
                // Waits for the new process to reach an idle message loop before the first ping.
                serverProcess.WaitForInputIdle();
                WaitForConnection(serverProcess);
            }
            fileTiming.Stop();
        }

        /// <summary>
        /// Checks only that the server executable is present. It does not check that the server is
        /// running.
        /// </summary>
        internal static bool ServerFileExists()
        {
            var serverFile = GetServerShimFilename();
            return File.Exists(serverFile);
        }

        private static string GetServerShimFilename()
        {
            return Path.Combine(FileLocations.ProgramDir, "BelraFen.exe");
        }

        /// <summary>
        /// The do-while pings at least once even when MaxTimeToWaitForConnect is zero. HasExited is
        /// checked on every pass so a crashed server fails fast instead of waiting out the full
        /// time.
        /// </summary>
        private static void WaitForConnection(Process serverProcess)
        {
            var connected = false;
            var timeElapsed = 0;
            var maxTimeToWaitForConnect = ClientConfig.MaxTimeToWaitForConnect;
            var timeBetweenConnectAttempts = ClientConfig.TimeBetweenConnectAttempts;
            do
            {
                if (serverProcess.HasExited)
                {
                    throw new Exception("Process terminated immediately upon startup");
                }
                Log.Debug(".... running SafeServerCheck");
                connected = SafeServerCheck();
                if (connected)
                {
                    break;
                }
                Log.Debug(".... waiting for server to launch and respond");
                Thread.Sleep(timeBetweenConnectAttempts);
                timeElapsed += timeBetweenConnectAttempts;
            }
            while (timeElapsed < maxTimeToWaitForConnect);

            if (!connected)
                throw new Exception("No response from server");
        }

        //-----------------
        // SERVER INTERFACE
        //-----------------

        [DebuggerStepThrough]
        private static bool SafeServerCheck()
        {
            // Turns any failure into false. PingServer passes false to GetResult, so a failed ping
            // never calls back into EnsureServerIsRunning, which would recurse.
            try
            {
                return SettingsAction.PingServer();
            }
            catch
            {
                Log.Warn("SafeServerCheck Failed");
                return false;
            }
        }
    }
}
