/*
 * Reads the AtlasSettings client tuning values from the registry once, in the static constructor,
 * and exposes them through read-only properties. Each integer falls back to its named default when
 * RegistryHelper finds no value, and the two flags are true only for a nonzero DWORD. The
 * completion log strategy is the exception: it is read lazily, on first access to its property.
 * Any exception during that read yields Log instead of failing type initialization.
 */
using BelreVo.Utilities.Atlas.Settings;
using System;

namespace BelreVo.Utilities.Atlas.Settings
{
    internal static class ClientConfig
    {
        private const string AtlasSettingsSubkey = "AtlasSettings";
        /// <summary>
        /// Connect attempts are refused once the failure count exceeds this value. With 4, five
        /// consecutive failed attempts are made, and the sixth construction of a SettingsClient
        /// throws without trying.
        /// </summary>
        private const int DefaultMaxConsecutiveFailures = 4;
        private const int DefaultNumberOfProcessChecks = 5;
        /// <summary>
        /// These three are milliseconds. WaitForConnection sleeps TimeBetweenConnectAttempts after
        /// each failed ping until the total reaches MaxTimeToWaitForConnect, so 2000 / 100 gives at
        /// most 20 pings.
        /// </summary>
        private const int DefaultTimeBetweenProcessChecks = 100;
        private const int DefaultMaxTimeToWaitForConnect = 2000;
        private const int DefaultTimeBetweenConnectAttempts = 100;

        private static readonly bool _dontLaunchServer;
        private static readonly int _maxConsecutiveFailures;
        private static readonly int _numberOfProcessChecks;
        private static readonly int _timeBetweenProcessChecks;
        private static readonly int _maxTimeToWaitForConnect;
        private static readonly int _timeBetweenConnectAttempts;
        private static readonly bool _dontUseFastServerCheck;
        private static readonly Lazy<CompletionLogStrategy> _completionLogStrategySetting;

        static ClientConfig()
        {
            // Lazy defers this registry read until CompletionLogStrategySetting is first read. The
            // catch means any exception from the read falls back to Log rather than escaping the
            // getter.
            _completionLogStrategySetting = new Lazy<CompletionLogStrategy>(() =>
            {
                try
                {
                    return RegistryHelper.GetRegistryEnumSetting<CompletionLogStrategy>(AtlasSettingsSubkey, "CompletionLogStrategy", CompletionLogStrategy.Log);
                }
                catch
                {
                    return CompletionLogStrategy.Log;
                }
            });

            //If you're debugging and don't want the client to launch the settings server exe,
            //set the DWORD value "Disable" under the settings subkey to a nonzero value.
            _dontLaunchServer       = RegistryHelper.GetRegistryIntSetting(AtlasSettingsSubkey, "Disable", 0) != 0;
            _maxConsecutiveFailures = RegistryHelper.GetRegistryIntSetting(AtlasSettingsSubkey, "MaxConsecutiveFailures", DefaultMaxConsecutiveFailures);
            _numberOfProcessChecks  = RegistryHelper.GetRegistryIntSetting(AtlasSettingsSubkey, "NumberOfProcessChecks", DefaultNumberOfProcessChecks);
            _timeBetweenProcessChecks = RegistryHelper.GetRegistryIntSetting(AtlasSettingsSubkey, "TimeBetweenProcessChecks", DefaultTimeBetweenProcessChecks);
            _maxTimeToWaitForConnect  = RegistryHelper.GetRegistryIntSetting(AtlasSettingsSubkey, "MaxTimeToWaitForConnect", DefaultMaxTimeToWaitForConnect);
            _timeBetweenConnectAttempts = RegistryHelper.GetRegistryIntSetting(AtlasSettingsSubkey, "TimeBetweenConnectAttempts", DefaultTimeBetweenConnectAttempts);
            // A nonzero value makes ServerManager skip the mutex-based fast check, so every
            // EnsureServerIsRunning call goes through the process-count loop.
            _dontUseFastServerCheck = RegistryHelper.GetRegistryIntSetting(AtlasSettingsSubkey, "DontUseFastServerCheck", 0) != 0;
        }

        /// <summary>
        /// The registry value is parsed into this enum. Log is both the default when the value is
        /// absent and the fallback when reading throws.
        /// </summary>
        public enum CompletionLogStrategy
        {
            DontLog = 0,
            InhouseOnly = 1,
            Log = 2
        }

        //-----------
        // PROPERTIES
        //-----------

        internal static bool DontLaunchServer
        {
            get { return _dontLaunchServer; }
        }
        internal static int MaxConsecutiveFailures
        {
            get { return _maxConsecutiveFailures; }
        }
        internal static int NumberOfProcessChecks
        {
            get { return _numberOfProcessChecks; }
        }
        internal static int TimeBetweenProcessChecks
        {
            get { return _timeBetweenProcessChecks; }
        }
        internal static int MaxTimeToWaitForConnect
        {
            get { return _maxTimeToWaitForConnect; }
        }
        internal static int TimeBetweenConnectAttempts
        {
            get { return _timeBetweenConnectAttempts; }
        }
        internal static bool DontUseFastServerCheck
        {
            get { return _dontUseFastServerCheck; }
        }
        /// <summary>
        /// The first read triggers the registry lookup, and later reads return the cached value.
        /// </summary>
        internal static CompletionLogStrategy CompletionLogStrategySetting
        {
            get { return _completionLogStrategySetting.Value; }
        }
    }
}
