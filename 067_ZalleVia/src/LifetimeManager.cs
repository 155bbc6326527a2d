using System;
using BelreVo.Utilities.Atlas;

namespace ZalleVia
{
    /// <summary>
    /// Decides at startup whether the helper should exit at once, exit when the ALVATECPipe
    /// process is gone, or keep running and poll for an AuthType mismatch.
    /// </summary>
    public class LifetimeManager
    {
        private const int AuthTypeCheckIntervalInMs = 60000;
        
        bool _dependsOnAlvatecProcesses = false;
        bool _shouldQuitNow = false;
        IZalleViaTimer _processCheckTimer = new ZalleViaTimer();
        IZalleViaTimer _authTypeCheckTimer = new ZalleViaTimer();
        public bool ShouldQuitNow => _shouldQuitNow;

        /// <summary>
        /// These delegates are fields so the internal constructor can swap them. Field initializers
        /// run before either constructor body, so the defaults are in place before Initialize reads
        /// them.
        /// </summary>
        Action StopCheckingDisabledAddins = DisabledAddins.BeginShutdown;
        Action EndProgram = End;
        Func<bool> IsRunningOnCitrix       = TerminalServices.IsRunningOnCitrix;
        Func<Settings.LaunchBehaviorType> GetLaunchBehaviorSetting
                                           = delegate { return Settings.LaunchOption; };
        Func<bool> IsAuthTypeMismatched    = AuthTypeMismatchDetector.HasMismatch;
        Func<bool> AlvatecProcessesAreRunning  = delegate { return ProcessHelper.ProcessExistsInCurrentSession("ALVATECPipe"); };
        
        public LifetimeManager()
        {
            Initialize();
        }

       private void Initialize()
        {
            // ShouldQuitNow should only be set during initialization (i.e. the constructor)
            var launchOption = GetLaunchBehaviorSetting();
            Log.Info($"Launch option: {launchOption}");
            // An undefined launch option falls through to the default branch and leaves both flags
            // false, so it behaves like RunContinously.
            switch (launchOption)
            {
                case Settings.LaunchBehaviorType.CheckOnceAndExit:
                    _shouldQuitNow = true;
                    break;
                case Settings.LaunchBehaviorType.MonitorBelreVoProcesses:
                    _dependsOnAlvatecProcesses = true;
                    break;
                case Settings.LaunchBehaviorType.MonitorBelreVoProcessesOnCitrix:
                    // On a non-Citrix session this leaves the flag false, so the mismatch check
                    // below can still switch to process monitoring.
                    _dependsOnAlvatecProcesses = IsRunningOnCitrix();
                    break;
                case Settings.LaunchBehaviorType.RunContinously:
                    break;
                default:
                    Log.Error("Invalid launch option: " + Settings.LaunchOption.ToString());
                    break;
            }

            // If the AuthType regkey has been manually set to nLDAP, but that wasn't accurate (i.e. the user wasn't on the VPN)
            // we will have created an LDAP cache (configured either to use the specified office and addin stub, or autodetected)
            // If the user then switches to the VPN and to nLDAP, we want to release the cached LDAP-XLL backing path. We do
            // this by moving from expecting to exit after all ALVATECFuel process exits to a registry tick check approach.
            //
            // This can also happen if the machine launch an ALVATEC/PA process before Microsoft Teams is installed, moving the file
            // that was locked back under the Programs folder and breaking the XLL files under the cacheroot path. To avoid a 
            // potential race condition here, however, check only if the default launch behavior (MonitorBelreVoProcessesOnCitrix)
            // resulted in _dependsOnAlvatecProcesses remaining false.
            if (!_shouldQuitNow && !_dependsOnAlvatecProcesses && IsAuthTypeMismatched())
            {
                Log.Info("Resolved AuthType no longer matches the registry setting at startup; switching to ALVATEC-process-lifetime monitoring so the stale cache can be released.");
                _dependsOnAlvatecProcesses = true;
            }

            // The && binds tighter than ||, so this quits at startup only for CheckOnceAndExit, or
            // when process monitoring applies and no ALVATECPipe process exists yet.
            _shouldQuitNow = _shouldQuitNow || _dependsOnAlvatecProcesses && !AlvatecProcessesAreRunning();
        }

        // Use this constructor to override the required methods
        internal LifetimeManager(
            IZalleViaTimer processCheckTimer = null,
            IZalleViaTimer authTypeCheckTimer = null,
            Action disabledAddinsShutdown = null,
            Action endProgram = null,
            Func<Settings.LaunchBehaviorType> getLaunchBehavior = null,
            Func<bool> isOnCitrix = null,
            Func<bool> areAlvatecProcessesRunning = null,
            Func<bool> isAuthTypeMismatched = null)
        {
            // Every null argument keeps the default from the field initializer. Initialize runs
            // last so the substituted launch setting and probes are the ones it sees.
            _processCheckTimer = processCheckTimer ?? _processCheckTimer;
            _authTypeCheckTimer = authTypeCheckTimer ?? _authTypeCheckTimer;
            StopCheckingDisabledAddins = disabledAddinsShutdown ?? StopCheckingDisabledAddins;
            EndProgram = endProgram ?? EndProgram;
            AlvatecProcessesAreRunning = areAlvatecProcessesRunning ?? AlvatecProcessesAreRunning;
            IsRunningOnCitrix     = isOnCitrix ?? IsRunningOnCitrix;
            GetLaunchBehaviorSetting = getLaunchBehavior ?? GetLaunchBehaviorSetting;
            IsAuthTypeMismatched  = isAuthTypeMismatched ?? IsAuthTypeMismatched;            
            Initialize();
        }

        /// <summary>
        /// Timer callback. The addin checks stop and the app ends before the timer is stopped. An
        /// exception from any of these is only logged, so the timer keeps firing and the check
        /// repeats on the next tick.
        /// </summary>
        void QuitIfNoAlvatecProcesses()
        {
            try
            {
                if (!AlvatecProcessesAreRunning())
                {
                    StopCheckingDisabledAddins();
                    EndProgram();
                    _processCheckTimer.Stop();
                }
            }
            catch (Exception exception)
            {
                Log.Error(exception);
            }
        }

        /// <summary>
        /// This polls only while process monitoring is off. Once a mismatch is seen it switches for
        /// good: the AuthType timer stops and the process timer starts.
        /// </summary>
        void CheckForAuthTypeMismatch()
        {
            try
            {
                if (_dependsOnAlvatecProcesses)
                {
                    _authTypeCheckTimer.Stop();
                    return;
                }
                if (IsAuthTypeMismatched())
                {
                    Log.Info("Resolved AuthType no longer matches the registry setting; switching to ALVATEC-process-lifetime monitoring.");
                    _dependsOnAlvatecProcesses = true;
                    _authTypeCheckTimer.Stop();
                    _processCheckTimer.Start(Settings.TimeBetweenChecksInMs, QuitIfNoAlvatecProcesses);
                    // Runs one check now instead of waiting a full TimeBetweenChecks interval,
                    // which is 30 s by default.
                    QuitIfNoAlvatecProcesses();
                }
            }
            catch (Exception exception)
            {
                Log.Error(exception);
            }
        }
        
        /// <summary>
        /// Shutdown must go through the WPF dispatcher because timer callbacks may run on another
        /// thread. Without a current App there is nothing to end, so this only logs.
        /// </summary>
        static void End()
        {
            try
            {
                var currentApp = App.Current;
                if (currentApp == null)
                {
                    throw new Exception("Shutdown requested but no Current app");
                }
                currentApp.Dispatcher.Invoke(currentApp.End);
            }
            catch (Exception exception)
            {
                Log.Error(exception);
            }
        }

        /// <summary>
        /// Use this method to start the timer that checks when to exit
        /// </summary>
        public void Start()
        {
            // Only one of the two timers is started: the process timer when monitoring ALVATEC
            // processes, otherwise the AuthType timer.
            if (_dependsOnAlvatecProcesses)
            {
                 _processCheckTimer.Start(Settings.TimeBetweenChecksInMs, QuitIfNoAlvatecProcesses);
                 return;
            }

            // If we dont depend on ALVATEC processes, we still have to check periodically 
            // for change in AUTHTYPE regkey. 
            _authTypeCheckTimer.Start(AuthTypeCheckIntervalInMs, CheckForAuthTypeMismatch);
        }
    }
}
