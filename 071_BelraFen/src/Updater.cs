/*
 * Keeps the active settings context in step with a settings store. A sync compares local and
 * server timestamps per layer. Newer server customizations trigger a full reload, newer server
 * defaults are taken, and newer local customizations schedule a delayed push. Results travel back
 * in an UpdateResult and are installed through SetCurrentContext. Syncs and full reloads are
 * serialized on UpdateLock, while the push runs later from PushToServerTrigger.
 */
using System;
using System.Diagnostics;
using System.Linq;
using System.Threading;
using BelreVo.Utilities.Atlas;
using BelraFen.Contracts;

namespace BelraFen
{
    internal class Updater
    {
        /// <summary>
        /// Chosen once, when the class is first used; an unrecognized Config.SettingsService value
        /// throws from GetStore and so fails type initialization.
        /// </summary>
        private static ISettingsStore Store = GetStore();

        /// <summary>
        /// Guards both sync and full reload. Monitor locks are reentrant, so
        /// GetNewSettingsFromServer can take it again when it is reached from inside
        /// SyncWithServerIfNeeded.
        /// </summary>
        private static object UpdateLock = new object();

        /// <summary>
        /// When pushing user customizations to the server, waiting for pushToServerWaitTimeInMsec after
        /// the last settings change before initiating the push. This is to avoid sending multiple consecutive requests. (ED-114880)
        /// </summary>
        private const int PushToServerWaitTimeInMsec = 1500;
        /// <summary>
        /// StartWaiting is called from SyncWithServer when local customizations are newer; the push
        /// reads whichever context is current when it fires.
        /// </summary>
        private static readonly InactivityBasedTrigger PushToServerTrigger = new InactivityBasedTrigger(PushToServerWaitTimeInMsec,
             PushUserCustomizationsToServer,
            "push to server");

        /// <summary>
        /// Starts a non-blocking call to get new settings from the server.  If
        /// the local settings differ from what's on the server, replace them
        /// with the server's versions.
        /// </summary>
        public static void SyncWithServerAsync()
        {
            // The catch matters: an exception escaping a thread-pool work item would end the
            // process.
            ThreadPool.QueueUserWorkItem(_ =>
                                             {
                                                 try
                                                 {
                                                     SyncWithServerIfNeeded();
                                                 }
                                                 catch (Exception ex)
                                                 {
                                                     Log.Error("SyncWithServerAsync failed", ex);
                                                 }
                                             });
        }
            
        public static void SyncWithServerIfNeeded()
        {
            lock (UpdateLock)
            {
                var updateContext = new UpdateContext
                {
                    Context = GetCurrentContext(), // Get the settings that are active before syncing
                    PromptForLogin = false
                };
                // WasUpdated comes either from a full reload, which fills NewSettings, or from
                // newer server sections, which fill NewDefaults or NewCustomizations and leave
                // NewSettings null. That second case is why installation falls back to duplicating
                // the current settings.
                var result = CompareSettingsWithServer(updateContext);

                // Replace the current context (chiefly: the settings).  Guards against a user changing the settings
                // since the time of syncing. (In which case it's not appropriate to overwrite new current settings with
                // the old ones.)
                if (result.WasUpdated)
                    SetCurrentContext(new Context(result.NewSettings ?? GetCurrentContext().Settings.Duplicate(
                               result.NewDefaults, result.NewCustomizations)));
            }
        }

        /// <summary>
        /// Checks user customizations before resolved defaults; if the server's customizations are
        /// newer, it returns a full reload at once and never compares the defaults layer. Any
        /// exception is logged and the result built so far is returned, so WasUpdated stays false
        /// unless a layer was already taken.
        /// </summary>
        private static UpdateResult CompareSettingsWithServer(UpdateContext updateContext)
        {
            var result = new UpdateResult();

            try
            {
                var oldContext = updateContext.Context;
                var currentUserCustomizationGroup = oldContext.Settings.Customizations.GroupName;
                // Both layers use the group of the current customizations, so defaults are
                // compared for that group.
                var pathForDefaultGroup = new SettingsPath(oldContext.Credentials, currentUserCustomizationGroup); // important: Customizations group
                foreach (var layer in new[] {SettingsLayer.UserCustomization, SettingsLayer.ResolvedDefault})
                {
                    var serverTimestampString = Store.GetTimestamp(layer, pathForDefaultGroup);
                    DateTime? serverTimestamp = null;
                    // A missing server timestamp is passed on as null rather than parsed.
                    if (serverTimestampString != null)
                    {
                        serverTimestamp = SettingsMetadata.StringToDateTimeUtc(serverTimestampString);
                    }
                    var syncState = oldContext.Settings.GetSyncState(layer, serverTimestamp);
                    bool isUserCustomizationLayer = layer == SettingsLayer.UserCustomization;
                    if (isUserCustomizationLayer && syncState == SyncState.ServerIsNewer)
                    {
                        return GetNewSettingsFromServer();
                    }
                    SyncLayerWithServer(layer, syncState, pathForDefaultGroup, result);
                }
            }
            catch (Exception ex)
            {
                Log.Error("Sync failure.", ex);
            }

            return result;
        }

        /// <summary>
        /// InSync does nothing, Indeterminate only warns, and an unauthenticated user cancels this
        /// layer with a warning; other exceptions reach the caller's catch.
        /// </summary>
        private static void SyncLayerWithServer(SettingsLayer layer, SyncState syncState, SettingsPath path,
                                                UpdateResult result)
        {
            try
            {
                switch (syncState)
                {
                    case SyncState.ServerIsNewer:
                    case SyncState.LocalIsNewer:
                        SyncWithServer(layer, syncState, path, result);
                        break;
                    case SyncState.InSync:
                        break;
                    case SyncState.Indeterminate:
                        Log.Warn("Indeterminate sync state--no timestamps on local or server data.");
                        break;
                    default:
                        throw new ArgumentOutOfRangeException();
                }
            }
            catch (NotAuthenticatedException)
            {
                Log.Warn("SyncWithServer canceled.  User not authenticated.");
            }
        }

        private static void SyncWithServer(SettingsLayer layer, SyncState syncState, SettingsPath path,
                                           UpdateResult result)
        {
            // Through CompareSettingsWithServer, only the defaults layer arrives here as
            // ServerIsNewer, since newer server customizations return early there.
            if (syncState == SyncState.ServerIsNewer)
            {
                // No login prompt during a background sync.
                var updatedSection = Store.GetSection(layer, path, promptToLogIn: false);
                result.WasUpdated = true;
                switch (layer)
                {
                    case SettingsLayer.ResolvedDefault:
                        result.NewDefaults = updatedSection;
                        break;
                    case SettingsLayer.UserCustomization:
                        result.NewCustomizations = updatedSection;
                        break;
                    default:
                        throw new InvalidOperationException("Bad layer value in SyncWithServer: " + layer);
                }
            }
            else if (syncState == SyncState.LocalIsNewer)
            {
                // Newer local defaults are logged and left as they are; nothing is pushed.
                if (layer != SettingsLayer.UserCustomization)
                {
                    // Not a scenario we want to support since Excel admin scenarios don't quite support overrides
                    Log.Error("Local default timestamp is newer than server default");
                    return;
                }
                // The push waits for the inactivity delay, so repeated calls close together lead
                // to one push.
                PushToServerTrigger.StartWaiting();
            }
        }

        /// <summary>
        /// Gives UNKNOWN when there is no context or no settings.
        /// </summary>
        private static string UserIdFromContext(Context context)
        {
            if (context == null || context.Settings == null)
            {
                return "UNKNOWN";
            }
            return context.Settings.UserId;
        }

        /// <summary>
        /// Builds a context from freshly fetched settings, or returns null when the fetch failed.
        /// </summary>
        public static Context GetNewContext()
        {
            var updateResult = GetNewSettingsFromServer();
            if (updateResult.WasUpdated && updateResult?.NewSettings != null)
                return new Context(updateResult.NewSettings);
            return null;
        }

        private static UpdateResult GetNewSettingsFromServer()
        {
            // Store.ClearCache runs before the fetch. A failed fetch calls Integrity.Fail and
            // reports WasUpdated false. A result with OnlyDefaultsAreValid false calls
            // Integrity.Clear, and a defaults-only result updates settings but leaves Integrity
            // untouched.
            lock (UpdateLock)
            {
                var result = new UpdateResult();

                CombinedSettingList newSettings = null;
                Store.ClearCache();
                newSettings = SettingsFromServer();
                bool shouldUpdate = newSettings != null;
                if (newSettings == null)
                    Integrity.Fail();
                else if (!newSettings.OnlyDefaultsAreValid) Integrity.Clear();

                if (shouldUpdate)
                {
                    result.NewSettings = newSettings;
                    result.WasUpdated = true;
                }

                return result;
            }
        }

        /// <summary>
        /// Fetches credentials, then customizations, then defaults, because the defaults path needs
        /// the customization group name. Each failure is logged and becomes a null result,
        /// including missing credentials or a null customizations section reaching the GroupName
        /// access.
        /// </summary>
        private static CombinedSettingList SettingsFromServer()
        {
            try
            {
                var timer = Stopwatch.StartNew();

                var credentials = CredentialManager.FetchAndCacheCredentials(true);
                if (credentials == null) throw new Exception("Could not obtain credentials.");
                var customizations = GetCustomizationsFromStore(credentials);
                var pathForDefaultGroup = new SettingsPath(credentials, customizations.GroupName);
                var defaults = Store.GetSection(SettingsLayer.ResolvedDefault, pathForDefaultGroup, promptToLogIn: true);
                var combined = new CombinedSettingList(defaults, customizations, credentials);

                Log.Info(String.Format(
                    "Initialized settings from server in {0:0.00} seconds. Item counts - Defaults: {1}, Customizations: {2}"
                    , timer.Elapsed.TotalSeconds, defaults.Count, customizations.Count));

                return combined;
            }
            catch (Exception ex)
            {
                Log.Error("Error initializing setting list from server", ex);
                return null;
            }
        }

        /// <summary>
        /// Customizations are read with no group in the path; failures are logged and yield null.
        /// </summary>
        private static SettingsSection GetCustomizationsFromStore(CredentialDetails credentials)
        {
            try
            {
                var path = new SettingsPath(credentials, null);
                var customizations = Store.GetSection(SettingsLayer.UserCustomization, path, promptToLogIn: true);
                Log.Info("Settings retrieved from server, last modified: " + customizations.Timestamp);
                return customizations;
            }
            catch (Exception ex)
            {
                Log.Error("Failed to get user customizations from server.", ex);
                return null;
            }
        }

        /// <summary>
        /// Runs from PushToServerTrigger using cached credentials. It rejects null credentials and
        /// the serial 000000 by throwing; those errors and any store error are logged, never
        /// rethrown. Nothing is sent when there is no current settings list.
        /// </summary>
        internal static void PushUserCustomizationsToServer()
        {
            try
            {
                var combinedSettingList = GetCurrentSettings();
                if (combinedSettingList != null)
                {
                    var credentials = CredentialManager.CachedCredentials(false);

                    if (credentials == null) throw new Exception("No credentials available from CredentialManager");
                    if (credentials.Serial == "000000") throw new Exception("Serial 000000 is invalid");

                    var path = new SettingsPath(credentials, null);
                    Store.PutSection(combinedSettingList.Customizations, path);
                }
            }
            catch (Exception ex)
            {
                Log.Error("Pushing customizations to User Settings online failed", ex);
            }
        }

        private static CombinedSettingList GetCurrentSettings()
        {
            return GetCurrentContext()?.Settings;
        }

        private static Context GetCurrentContext()
        {
            return ContextManager.Current.GetContext();
        }

        private static void SetCurrentContext(Context context)
        {
            ContextManager.Current.SetContext(context);
        }

        /// <summary>
        /// Mock selects the sample data store and UserSettings the online store.
        /// </summary>
        private static ISettingsStore GetStore()
        {
            var store = Config.SettingsService;
            switch (store)
            {
                case Config.Service.Mock:
                    return SampleData.Instance();
                case Config.Service.UserSettings:
                    return new Online();
                default:
                    throw new ArgumentOutOfRangeException();
            }
        }
    }
}
