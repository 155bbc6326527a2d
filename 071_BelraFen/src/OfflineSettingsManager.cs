/*
 * Serves settings reads and writes for the current user's context and exchanges settings with the
 * server. OfflineSettingsManager resolves paths against the current Context's CombinedSettingList.
 * Each change arms one shared trigger, whose handler persists through the local store and asks
 * Updater to sync. Online implements ISettingsStore over a lazily created service wrapper and
 * takes the default timestamp as the newest of three layers. OnlineCache keeps fetched sections by
 * path in a concurrent dictionary.
 */
namespace BelraFen {

    using BelreVo.Utilities.Atlas;
    using BelreVo.Utilities.Atlas.Settings;
    using BelraFen.Contracts;

    using System;
    using System.Collections.Generic;
    using System.Linq;

    class OfflineSettingsManager {

        const string Separator = "/";

        const int SettingsChangeWaitTimeInMsec = 500;

        /// <summary>
        /// All local changes arm this one trigger; HandleLocalSettingsChange does the persist and
        /// sync.
        /// </summary>
        static readonly InactivityBasedTrigger SettingsChangeTrigger = new InactivityBasedTrigger(SettingsChangeWaitTimeInMsec,
                                                                                                  HandleLocalSettingsChange,
                                                                                                  "settings change (persist)");
        /// <summary>
        /// Internal and assignable, so another ILocalStore can replace the Persister.
        /// </summary>
        internal static ILocalStore _localStore = new Persister();

        /// <summary>
        /// Taken from ContextManager.Current on first use unless SetContext supplied one.
        /// </summary>
        static IContextManager _context;

        static Context CurrentContext => (_context ?? (_context = ContextManager.Current)).GetContext();
        /// <summary>
        /// Throws instead of returning null, so callers of AllSettings get either a list or an
        /// ApplicationException.
        /// </summary>
        static CombinedSettingList AllSettings => CurrentContext?.Settings ?? throw new ApplicationException("Failed to get settings for current context");

        internal static string GetSettings(string path)
        {
            // For example "a/b" becomes "a/b/" before matching.
            path = TerminateWithSeparator(path);
            var settings = AllSettings.Matching(path);
            return settings?.ToJson();
        }

        public static string GetDefaults()
        {
            var defaults = AllSettings?.Defaults;
            return defaults == null ? null : SettingList.FromNameValueDictionary(defaults.GetSettingsAsDictionary()).ToJson();
        }

        internal static string GetValue(string path, string name)
        {
            EnsureHasValue(name, "name");
            // Path "a" and name "b" give "a/b".
            string settingsPath = MakePath(path, name);
            return AllSettings.GetResolvedValue(settingsPath);
        }

        internal static void SetValue(string path, string name, string value)
        {
            string settingsPath = MakePath(path, name);
            AllSettings.SetValue(settingsPath, value);
            // Only the in-memory list changes here; the file write and server sync happen later in
            // HandleLocalSettingsChange.
            OnLocalSettingsChange();
        }

        internal static void RestoreSingleDefault(string path, string name)
        {
            EnsureHasValue(path, "path");
            EnsureHasValue(name, "name");

            string pathToDelete = MakePath(path, name);
            AllSettings.DeleteCustomization(pathToDelete);
            OnLocalSettingsChange();
        }

        internal static void RestoreDefaults(string path)
        {
            // Accepts a null path, which is what the /resetuser command line passes.
            AllSettings.DeleteCustomizations(path);
            OnLocalSettingsChange();
        }

        /// <summary>
        /// Resets the context from the server only when credentials are cached and differ from
        /// those the settings belong to; with no settings or no cached credentials, nothing
        /// changes.
        /// </summary>
        internal static void ConfirmCurrentUser()
        {
            var context = CurrentContext;
            var allSettings = context?.Settings;

            if (allSettings != null)
            {
                var creds = CredentialManager.CachedCredentials(false);
                if (creds != null && !allSettings.MatchesCredentials(creds))
                {
                    // _context is known to be set here because CurrentContext was read above.
                    ResetContextForNewUser(context);
                }
            }
        }

        internal static void Preload()
        {
            ContextManager.Current.Preload();
        }

        private static void ResetContextForNewUser(Context oldContext)
        {
            _context.ResetFromServer();
            // CurrentContext is read again after the reset, so the message shows the old and the
            // new user ID.
            Log.Warn($"User context changed from {UserIdFromContext(oldContext)} to {UserIdFromContext(CurrentContext)}. Regenerating settings from server.");
        }

        private static string UserIdFromContext(Context context) => context?.Settings == null ? "UNKNOWN" : context.Settings.UserId;

        static void OnLocalSettingsChange()
        {
            SettingsChangeTrigger.StartWaiting();
        }

        static void HandleLocalSettingsChange()
        {
            // Errors are logged, not rethrown, since the caller that made the change has already
            // returned.
            try
            {
                _localStore.Persist();
                Updater.SyncWithServerIfNeeded();
            }
            catch (Exception ex)
            {
                Log.Error(ex);
            }
        }

        static void EnsureHasValue(string arg, string argName = null)
        {
            if (string.IsNullOrEmpty(arg))
            {
                // An empty string also raises ArgumentNullException.
                throw new ArgumentNullException(argName, arg);
            }
        }

        static string TerminateWithSeparator(string path)
        {
            if (!path.EndsWith(Separator, StringComparison.Ordinal))
            {
                return path + Separator;
            }
            return path;
        }

        static string MakePath(params string[] components)
        {
            // Joins without trimming, so ("a/", "b") gives "a//b".
            return string.Join(Separator, components);
        }

        /// <summary>
        /// Instance method, but it sets the shared static field, so every later call on the class
        /// uses this context.
        /// </summary>
        internal void SetContext(IContextManager context)
        {
            _context = context;
        }
    }


	public class Online : ISettingsStore
    {
        /// <summary>
        /// The layers checked, in this order, for the newest default timestamp.
        /// </summary>
        static readonly Layer[] DefaultLayers = { Layer.BelreVoDefault, Layer.GroupDefault, Layer.ClientDefault };

        static IServiceWrapper _service;

        /// <summary>
        /// Created on first get; after ClearCache sets it to null, the next get builds a new
        /// UserSettingsServiceWrapper.
        /// </summary>
        internal static IServiceWrapper Service
        {
            get { return _service ?? (_service = new UserSettingsServiceWrapper()); }
            set { _service = value; }
        }

        public string GetTimestamp(SettingsLayer layerId, SettingsPath path)
        {
            if (path == null)
            {
                throw new ArgumentNullException(nameof(path));
            }
            // ResolvedDefault takes the newest of the three default-layer timestamps,
            // UserCustomization reads its own layer, and any other value throws.
            switch (layerId)
            {
                case SettingsLayer.ResolvedDefault:
                    return NewestDefaultTimestamp(path);
                case SettingsLayer.UserCustomization:
                    return GetSingleLayerTimestamp(PathParameter(Layer.UserCustomization, path));
                default:
                    throw new ArgumentOutOfRangeException(nameof(layerId));

            }
        }

        public SettingsSection GetSection(SettingsLayer layerId, SettingsPath settingsPath, bool promptToLogIn = false)
        {
            var pathString = PathParameter(ConvertSettingsLayerToDataLayer(layerId), settingsPath);
            var section = new SettingsSection(Service.GetRawSettings(pathString, promptToLogIn), layerId);

            if (layerId == SettingsLayer.ResolvedDefault)
            {
                // The section's timestamp is replaced by the newest default-layer one, which is
                // null when no layer reports a timestamp.
                section.Metadata.SetTimestamp(NewestDefaultTimestamp(settingsPath));
            }
            return section;
        }

        public void PutSection(SettingsSection section, SettingsPath settingsPath)
        {
            // Data and path are read on the calling thread; the server write runs later on a
            // thread-pool thread, and this method neither waits for it nor sees its errors.
            var data = section.CopyOfData;
            var layerPath = PathParameter(Layer.UserCustomization, settingsPath);
            System.Threading.ThreadPool.QueueUserWorkItem(t => Service.ReplaceSettingsSection(data, layerPath));
        }

        private string NewestDefaultTimestamp(SettingsPath path)
        {
            var list = new List<DateTime>();
            foreach (var layerId in DefaultLayers)
            {
                var defaultPath = PathParameter(layerId, path);
                // A layer whose path is null or empty is skipped.
                if (string.IsNullOrEmpty(defaultPath))
                    continue;
                var timestampString = GetSingleLayerTimestamp(defaultPath);
                if (!string.IsNullOrEmpty(timestampString))
                    list.Add(SettingsMetadata.StringToDateTimeUtc(timestampString));
            }
            // If GroupDefault reports a time T1 and ClientDefault a later T2, T2 is returned,
            // formatted again; if no layer reports a timestamp, the result is null.
            if (list.Count > 0)
                return SettingsMetadata.DateTimeUtcToString(list.Max());
            return null;
        }

        string GetSingleLayerTimestamp(string path)
        {
            if (path == null)
            {
                throw new ArgumentNullException(nameof (path));
            }
            if (SettingsPath.IsCompoundPath(path))
            {
                throw new ArgumentException("Compound path not valid for GetSingleLayerTimestamp", nameof (path));
            }
            string str = null;
            Log.Debug("Retrieving server timestamp for " + path);
            Dictionary<string, string> rawSettings = Service.GetRawSettings(path, false);
            // str stays null when the raw settings lack the Metadata/LastUpdate key.
            if (rawSettings.ContainsKey("Metadata/LastUpdate"))
                str = rawSettings["Metadata/LastUpdate"];
            Log.Info("Timestamp for " + path + ": " + str);
            return str;
        }

        /// <summary>
        /// Maps a data layer to the matching path form; the BelreVoDefault layer uses the global
        /// path regardless of the given path.
        /// </summary>
        static string PathParameter(Layer layerId, SettingsPath pathService)
        {
            string path;
            switch (layerId)
            {
                case Layer.BelreVoDefault:
                    path = SettingsPath.Global;
                    break;
                case Layer.ClientDefault:
                    path = pathService.Client;
                    break;
                case Layer.GroupDefault:
                    path = pathService.Group;
                    break;
                case Layer.ResolvedDefault:
                    path = pathService.Defaults;
                    break;
                case Layer.UserCustomization:
                    path = pathService.Customizations;
                    break;
                case Layer.AllResolved:
                    path = pathService.All;
                    break;
                default:
                    throw new ArgumentOutOfRangeException(nameof(layerId));
            }
            return path;
        }

        /// <summary>
        /// Any value other than these two throws, so GetSection accepts only ResolvedDefault and
        /// UserCustomization.
        /// </summary>
        static Layer ConvertSettingsLayerToDataLayer(SettingsLayer layerId)
        {
            switch (layerId)
            {
                case SettingsLayer.ResolvedDefault:
                    return Layer.ResolvedDefault;
                case SettingsLayer.UserCustomization:
                    return Layer.UserCustomization;
                default:
                    throw new InvalidOperationException("Invalid settings layer value: " + layerId);
            }
        }

        public void ClearCache()
        {
            Service = null;
        }
    }


    public class OnlineCache
    {
        readonly System.Collections.Concurrent.ConcurrentDictionary<string, SettingsData> _sections =
            new System.Collections.Concurrent.ConcurrentDictionary<string, SettingsData>();

        public void AddSettings(string path, Dictionary<string, string> settings)
        {
            // Replaces any section already stored under the path.
            _sections.SetValue(path, new SettingsData(settings));
        }

        public SettingsData GetSettingsSection(string path)
        {
            Log.Debug("Checking section [" + path + "] - " + (_sections.ContainsKey(path) ? "*HIT*" : "miss"));
            SettingsData data;
            return _sections.TryGetValue(path, out data) ? data : null;
        }

        public class SettingsData : Dictionary<string, string>
        {
            /// <summary>
            /// The Dictionary copy constructor copies the entries, so later changes to the caller's
            /// dictionary don't reach the cache.
            /// </summary>
            public SettingsData(Dictionary<string, string> source) : base(source)
            {
            }

        }

    }

    public static class ConcurrentDictionaryExtensions
    {
        public static void SetValue<TKey, TValue>(this System.Collections.Concurrent.ConcurrentDictionary<TKey, TValue> dictionary, TKey key, TValue value)
        {
            // The update factory ignores the old value, so afterward the key holds value whether
            // or not it existed before.
            dictionary.AddOrUpdate(key, value, (k, v) => value);
        }
    }
}
