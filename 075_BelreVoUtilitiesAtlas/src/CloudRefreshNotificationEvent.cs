/*
 * Stores the cloud refresh button state as an int in a registry value and, after each change, sets
 * a named auto-reset event so waiters can reread the registry. Reads fall back to Default on any
 * exception. A Failed state stays until a caller passes overrideFailure, and writing the state
 * already stored does nothing.
 */
using System;
using System.Threading;

namespace BelreVo.Utilities.Atlas
{
    public class CloudRefreshNotificationEvent
    {
        public enum CloudRefreshButtonState
        {
            Default, // Default defines the initial entry state and when there is no notification triggered.
            Failed,
            Completed,
            Refreshing,
            OpenTaskPaneMessageHidden, // The user opened the Cloud Refresh pane: the notification is seen.
        }

        /// <summary>
        /// Created or opened by name when the type initializes; any process opening the same name
        /// shares it, and as an auto-reset event each Set releases one waiting thread.
        /// </summary>
        private static readonly EventWaitHandle _eventWaitHandle = new(false, EventResetMode.AutoReset, CloudRefreshNotifyEvent);
        private const string OfficeIntegration = "OfficeIntegration";
        public const string CloudRefreshButtonStateKey = "CloudRefreshButtonState";
        public const string CloudRefreshNotifyEvent = "Cloud_Refresh_NOTIFY";

        private static void SignalNotificationEvent()
        {
            try
            {
                _eventWaitHandle.Set();
            }
            catch (Exception ex)
            {
                Log.Error("Error signaling CloudRefresh notification event.", ex);
            }
        }

        public static CloudRefreshButtonState GetCloudRefreshButtonState()
        {
            try
            {
                return RegistryHelper.GetRegistryEnumSetting(OfficeIntegration, CloudRefreshButtonStateKey, CloudRefreshButtonState.Default);
            }
            catch (Exception ex)
            {
                Log.Error("Error retrieving registry value for CloudRefreshNotification, returning Default", ex);
                return CloudRefreshButtonState.Default;
            }
        }

        public static void SetCloudRefreshButtonState(CloudRefreshButtonState state, bool overrideFailure = false)
        {
            try
            {
                CloudRefreshButtonState previousState = RegistryHelper.GetRegistryEnumSetting(OfficeIntegration, CloudRefreshButtonStateKey, CloudRefreshButtonState.Default);
                // E.g. previous Failed, new Completed, no override: nothing is written or
                // signaled; previous Refreshing, new Completed: written and signaled. The single |
                // only combines two bools.
                if (((previousState != CloudRefreshButtonState.Failed) | overrideFailure) && previousState != state)
                {
                    RegistryHelper.SetRegistryIntSetting(OfficeIntegration, CloudRefreshButtonStateKey, (int)state);
                    SignalNotificationEvent(); //This is used instead of event subscription to avoid callbacks from different threads and race conditions with registry.
                }
            }
            catch (Exception e)
            {
                Log.Error("Exception when trying to set CloudRefreshButtonState Registry key", e);
            }
        }
    }
}
