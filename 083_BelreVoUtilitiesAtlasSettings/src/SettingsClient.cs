/*
 * COM-visible facade whose constructor makes sure the settings server is running. Its instance
 * methods forward directly to the static SettingsAction calls, turning JSON settings replies into
 * SettingList objects. Connect attempts are serialized on _connectLock and counted as consecutive
 * failures shared by every instance. Once that count exceeds ClientConfig.MaxConsecutiveFailures,
 * each new client is refused until ResetConnectionAttempts sets it back to zero. The server
 * connection lives in SettingsAction, so instances hold no state of their own.
 */
using BelreVo.Interop.AtlasSettings;
using System;
using System.Runtime.InteropServices;
using BelreVo.Utilities.Atlas.Settings.CompletionLogging;

namespace BelreVo.Utilities.Atlas.Settings
{
    [Guid("57B9FC4C-EE73-4764-9015-D2588ADFCC9F")]
    [ClassInterface(ClassInterfaceType.None)]
    [ComVisible(true)]
    public class SettingsClient : IAtlasSettingsClient, BelreVo.Interop.AtlasSettings.ISettingsClient, ICompletionClient
    {
        /// <summary>
        /// Process-wide count of Connect failures in a row. Any successful connect resets it to
        /// zero.
        /// </summary>
        private static int _consecutiveConnectFailures = 0;
        private static object _connectLock = new object();

        // Startup timing is logged only for the first SettingsClient created in the process.
        private static bool _haveLoggedStartup = false;

        //- Times how long it takes to create the first settings client
        //- Calls out to the private method Connect(), which makes sure that the
        //    settings server is running, using ServerManager.EnsureServerIsRunning();
        //    (lock on _connectLock)
        public SettingsClient()
        {
            Log.Debug("Connection requested");
            
            // Checked before any connect attempt, so a disabled server fails at once and leaves
            // the failure counter untouched.
            if (ClientConfig.DontLaunchServer)
            {
                throw new ClientCreationFailedException("AtlasSettings server disabled by setting; valid SettingsClient cannot be created");
            }
            //create a new timer if we haven't logged startup, and set _haveLoggedStartup
            //end timer when connect is done
            var startupTimer = _haveLoggedStartup ? null : new LoggingTimer("SettingsClient startup");
            // If Connect throws, the timer is never stopped and _haveLoggedStartup stays false, so
            // the next construction times startup again.
            Connect();
            if (startupTimer != null)
            {
                _haveLoggedStartup = true;
                startupTimer.Stop();
            }
        }

        public static bool DoesServerExist()
        {
            return ServerManager.ServerFileExists();
        }

        public static void ResetConnectionAttempts()
        {
            lock (_connectLock)
            {
                _consecutiveConnectFailures = 0;
            }
        }

        /// <summary>
        /// With the default of 4, this becomes true after the fifth consecutive failure.
        /// </summary>
        public static bool IsInFailureMode
        {
            get
            {
                return _consecutiveConnectFailures > ClientConfig.MaxConsecutiveFailures;
            }
        }

        private static void Connect()
        {
            lock (_connectLock)
            {
                // Checked inside the lock, so a constructor waiting behind a failing attempt sees
                // the updated count before it tries.
                if (IsInFailureMode)
                {
                    Log.Debug("Connect: Attempts exceeded. Aborting.");
                    throw new ClientCreationFailedException("SettingsClient creation aborted due to consecutive connect failures");
                }

                try
                {
                    Log.Debug("Connect: EnsureServerIsRunning");
                    ServerManager.EnsureServerIsRunning();
                    // A successful check clears earlier failures, so only an unbroken run of
                    // failures reaches failure mode.
                    _consecutiveConnectFailures = 0;
                }
                catch (Exception e)
                {
                    // The pre-increment puts the new count in the message, so the first failure
                    // reads "failure #1". The original exception is kept as the inner exception.
                    var message = string.Format("Error starting AtlasSettings server - failure #{0}", ++_consecutiveConnectFailures);
                    Log.Error(message, e);
                    throw new Exception(message, e);
                }
            }
        }

        public string OperationStart(string serializedStartArgs)
        {
            return SettingsAction.OperationStart(serializedStartArgs);
        }

        public void OperationEnd(string operationId, string serializedEndArgs = null)
        {
            SettingsAction.OperationEnd(operationId, serializedEndArgs);
        }

        public string Command(string args)
        {
            return SettingsAction.Command(args);
        }

        public SettingList GetSettings(string path)
        {
            // FromJson returns an empty list when the reply is null or empty.
            return SettingList.FromJson(SettingsAction.GetSettings(path));
        }

        public SettingList GetDefaults()
        {
            return SettingList.FromJson(SettingsAction.GetDefaults());
        }

        public string GetValue(string path, string name)
        {
            return SettingsAction.GetValue(path, name);
        }

        public void SetValue(string path, string name, string value)
        {
            SettingsAction.SetValue(path, name, value);
        }

        public void RestoreSingleDefault(string path, string name)
        {
            SettingsAction.RestoreSingleDefault(path, name);
        }

        public void RestoreDefaults(string path)
        {
            SettingsAction.RestoreDefaults(path);
        }
    }


}
