/*
 * Polls every five seconds on a thread-pool timer for any of three named processes in the current
 * session. When none are found, it stops polling and raises ProcessesDetectedNotRunning once.
 * StartDetecting and StopDetecting share the static _checkTimer. The callback calls StopDetecting
 * before raising the event, so detection must be started again before the event can fire again.
 */
using EvtaTra.Utilities;
using DMUtilities;
using System;
using System.Collections.Generic;
using System.Threading;

namespace SDMUtilities.Utilities
{
    public static class ProcessChecker
    {
        private static readonly List<string> _processes = new List<string>() { "Excel", "Marquee", "FDSWorkstation_x64" };

        private static Timer _checkTimer;

        private const int CheckingPeriod = 5 * 1000;

        public static event EventHandler ProcessesDetectedNotRunning;

        public static void StartDetecting()
        {
            if (_checkTimer == null)
            {
                // The first check runs one period after starting, not at once.
                _checkTimer = new Timer(CheckProcesses, null, CheckingPeriod, CheckingPeriod);
            }
            else
            {
                Logger.LogWarning("Tried to start already started timer.");
            }
        }

        public static void StopDetecting()
        {
            if (_checkTimer != null)
            {
                _checkTimer.Dispose();
                _checkTimer = null;
            }
        }

        private static void CheckProcesses(object stateInfo)
        {
            try
            {
                if (!IsAnyProcessRunning())
                {
                    // Stopping before raising the event keeps later ticks from raising it again.
                    StopDetecting();
                    OnProcessesDetectedNotRunning(EventArgs.Empty);
                }
            }
            catch (Exception e)
            {
                Logger.LogError("Failed to check processes.", e);
            }
        }

        private static void OnProcessesDetectedNotRunning(EventArgs e)
        {
            // The event is raised with a null sender.
            if (ProcessesDetectedNotRunning != null) ProcessesDetectedNotRunning(null, e);
        }

        /// <summary>
        /// This flag is cleared after the first lookup failure, so only that failure is logged for
        /// the life of the process.
        /// </summary>
        private static bool _shouldLogException = true;
        private static bool IsAnyProcessRunning()
        {
            if (_processes == null || _processes.Count == 0)
                return false;

            foreach (var process in _processes)
            {
                try
                {
                    if (ProcessThreadingHelper.AnyProcessWithNameInCurrentSession(process))
                        return true;
                }
                catch (Exception e)
                {
                    if (_shouldLogException)
                    {
                        Logger.LogError("Exception happened when trying to check " + process + " process existance", e);
                    }
                    _shouldLogException = false;
                    // A lookup error skips only this name; the remaining names are still
                    // checked.
                    continue;
                }
            }
            // Reached when no name matched, including when every lookup failed.
            return false;
        }
    }
}
