/*
 * Keeps the process alive while any listed client process runs in the current session, then calls
 * a termination callback. The one instance made by Lifetime arms an InactivityBasedTrigger that
 * calls CheckForClients. Each check either stops, re-arms the trigger, or runs the callback and
 * disposes. The static ShouldKeepRunning setter stops and restarts the same trigger.
 */
namespace BelraFen {

    using BelreVo.Utilities.Atlas;

    using System;
    using System.Collections.Generic;
    using System.Linq;

    class LifetimeManager : IDisposable
    {

        const int periodForCheckingClients = 5000;

        static InactivityBasedTrigger _checkForPossibleClients;
        static LifetimeManager _instance;
        static bool _shouldKeepRunning;
        static Action _terminationCallback;
        static bool _isDisposed;

        const string _defaultProcessesToKeepRunningFor = "excel,powerpnt,winword,fdssdm,zallevia";

        static List<string> GetProcessesToKeepRunningFor()
        {
            string items = null;
            try
            {
                items = Config.ProcessesToKeepRunningFor ?? _defaultProcessesToKeepRunningFor;
                return ListFromStringOfItems(items);
            }
            catch (Exception ex)
            {
                Log.Error("Failure loading keep alive processes from setting: " + items, ex);
                return ListFromStringOfItems(_defaultProcessesToKeepRunningFor);
            }
        }

        /// <summary>
        /// Trims each item and drops empty ones, so " excel, ,winword," yields ["excel",
        /// "winword"].
        /// </summary>
        static List<string> ListFromStringOfItems(string commaSeparatedItemsString)
        {
            return commaSeparatedItemsString.Split(',')
                .Select(item => item.Trim())
                .Where(item => item.Length > 0)
                .ToList();
        }

        /// <summary>
        /// Read once when the instance is built, so a later setting change is not seen by the
        /// checks.
        /// </summary>
        readonly List<string> _possibleClients = GetProcessesToKeepRunningFor();

        /// <summary>
        /// The trigger field stays null if creating the trigger throws; the error is only logged,
        /// and ShouldKeepRunning then just logs an error.
        /// </summary>
        LifetimeManager(Action terminationCallback)
        {
            _terminationCallback = terminationCallback;
            try
            {
                _checkForPossibleClients = new InactivityBasedTrigger(periodForCheckingClients, CheckForClients,
                                                                      "Checking for client processes");

                _checkForPossibleClients.StartWaiting();
            }
            catch (Exception ex)
            {
                Log.Error(ex);
            }
        }

        /// <summary>
        /// A later call returns the existing instance and ignores its callback.
        /// </summary>
        internal static LifetimeManager Lifetime(Action terminationCallback)
        {
            return
                _instance ?? (_instance = new LifetimeManager(terminationCallback));
        }

        void CheckForClients()
        {
            try
            {
                // Returns without re-arming, so checks pause until ShouldKeepRunning is set to
                // false.
                if (_isDisposed || ShouldKeepRunning)
                {
                    return;
                }

                if (Config.PreventAutoShutdown)
                {
                    return;
                }

                if (NoClientsAreRunning())
                {
                    try
                    {
                        // Dispose runs in finally so the trigger is stopped even if the callback
                        // throws; that exception is then logged by the outer catch.
                        _terminationCallback();
                    }
                    finally
                    {
                        Dispose();
                    }
                    return;
                }
                _checkForPossibleClients.StartWaiting();
            }
            catch (Exception ex)
            {
                Log.Error(ex);
            }
        }

        /// <summary>
        /// With an empty list All returns true, so the first check would terminate.
        /// </summary>
        bool NoClientsAreRunning()
        {
            return
                _possibleClients.All(processName => !ProcessHelper.ProcessExistsInCurrentSession(processName));
        }

        /// <summary>
        /// The flag is stored before the null check, so a value set before Lifetime is called still
        /// governs later checks.
        /// </summary>
        public static bool ShouldKeepRunning
        {
            private get { return _shouldKeepRunning; }
            set
            {
                _shouldKeepRunning = value;
                if (_checkForPossibleClients == null)
                {
                    Log.Error("Lifetime check not initialized");
                    return;
                }
                if (_shouldKeepRunning)
                {
                    _checkForPossibleClients.StopWaiting();
                    return;
                }
                _checkForPossibleClients.StartWaiting();
            }
        }

        public void Dispose()
        {
            // Makes a second call, such as from Program's using block after a check has already
            // disposed, do nothing.
            if (_isDisposed)
            {
                return;
            }
            _isDisposed = true;

            try
            {
                _terminationCallback = null;
                if (_checkForPossibleClients != null)
                {
                    _checkForPossibleClients.StopWaiting();
                    _checkForPossibleClients = null;
                }
            }
            catch (Exception ex)
            {
                Log.Error(ex);
            }
        }
    }

}
