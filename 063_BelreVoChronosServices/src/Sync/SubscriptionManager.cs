using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using BelreVo.Utilities.Office;
using BelreVo.Utilities.Office.Outlook;
using BelreVo.Utilities.Atlas;
using Newtonsoft.Json;

namespace BelreVo.Chronos.Services.Sync
{
    /// <summary>
    /// Process-wide singleton with manual reference counting. Each GetInstance call must be paired
    /// with one Dispose, and the shared instance is released only when the count returns to zero.
    /// </summary>
    public class SubscriptionManager : IDisposable
    {
        /// <summary>
        /// The path to the (former, deprecated) subscriptions database.
        /// </summary>
        private const string OldDatabaseDirectoryWithEnvVars = @"%localappdata%\BelreVo\Cache\Chronos";

        /// <summary>
        /// The filename of the (former, deprecated) subscriptions database.
        /// </summary>
        private const string OldDatabaseFilename = "SyncDatabase.json";

        /// <summary>
        /// The path and file name of the subscriptions database.
        /// </summary>
        private const string DatabaseRelativePath = "OUTLOOK_CHRONOS_SETTINGS";
        private const string DatabaseFilename = "SYNC_DB";
        private const string HistoryFilename = "HISTORY_DB";
        private const string StateFilename = "STATE_DB";

        /// <summary>
        /// The probable value of the first valid initial value.
        /// </summary>
        private const int InitialIdValue = 1;

        // Elements needed to operate
        private readonly ChronosContext _context;
        private IDictionary<int, Subscription> _subscriptions;
        private SubscriptionHistory _subscriptionHistory;
        private IDictionary<string, string> _states;

        /// <summary>
        /// The path to the old subscriptions database.
        /// </summary>
        private readonly string _oldDatabasePath;

        /// <summary>
        /// <b>True</b> if an old subscription was encountered.
        /// </summary>
        private bool _hasOldSubscription;

        /// <summary>
        /// The <see cref="SubscriptionManager">singleton</see> instance.
        /// </summary>
        private static SubscriptionManager _subscriptionManager;

        /// <summary>
        /// Tracks the number of references to the singleton instance.
        /// </summary>
        private static int _refCount;

        /// <summary>
        /// The set of subscriptions available to the subscription database. Note that modifying
        /// this list directly is highly discouraged. Use the appropriate methods when modifying
        /// this manually is the only option.
        /// </summary>
        public IDictionary<int, Subscription> Subscriptions
        {
            get { return _subscriptions; }
        }

        public bool IsInited
        {
            get { return _subscriptions != null; }
        }

        /// <summary>
        /// Return <b>True</b> if there were old subscriptions found, otherwise return <b>False</b>.
        /// </summary>
        public bool HasOldSubscription
        {
            get { return _hasOldSubscription; }
        }

        /// <summary>
        /// Get the singleton instance of the subscription manager. Note that if no instance exists,
        /// a new one will be created.
        /// </summary>
        /// <param name="context">A chronos context used to create a SubscriptionManager.</param>
        /// <returns>The singleton instance of the Chronos <c>SubscriptionManager</c>.</returns>
        public static SubscriptionManager GetInstance(ChronosContext context)
        {
            // The count is raised before the null check, so every call, including ones that return
            // the existing instance, needs a matching Dispose.
            _refCount++;

            if (_subscriptionManager != null)
            {
                return _subscriptionManager;
            }

            // A new instance is created only when an Application is present, because subscription
            // matching and migration both call into it.
            if (context?.Application == null)
            {
                throw new ArgumentException("Failed to initialize SubscriptionManager: ensure ChronosContext and Application are available.");
            }

            _subscriptionManager = new SubscriptionManager(context);
            return _subscriptionManager;
        }

        /// <summary>
        /// Create a new <c>SubscriptionManager</c>.
        /// </summary>
        protected SubscriptionManager(ChronosContext context)
        {
            _context = context;
            // A null dictionary marks "not loaded". IsInited, Subscribe and Load all depend on
            // this.
            _subscriptions = null;

            var oldDatabaseDirectory = Environment.ExpandEnvironmentVariables(OldDatabaseDirectoryWithEnvVars);
            _oldDatabasePath = Path.Combine(oldDatabaseDirectory, OldDatabaseFilename);
            _hasOldSubscription = false;
        }

        /// <summary>
        /// Attempt to subscribe to a calendar.
        /// </summary>
        /// <param name="subscription">The subscription info.</param>
        /// <returns>The subscription ID (or 0 if the subscription failed).</returns>
        public int Subscribe(Subscription subscription)
        {
            // Returning 0 means failure, because real IDs start at InitialIdValue and never use 0.
            if (_subscriptions == null)
            {
                return 0;
            }

            try
            {
                // First check if it already exists in the database
                foreach (var id in _subscriptions.Keys)
                {
                    var data = _subscriptions[id];
                    // Duplicate detection uses CompareSubscriptions rather than key equality. An
                    // equivalent subscription returns its existing ID instead of being added
                    // twice.
                    if (subscription.CompareSubscriptions(data, _context.Application) == 0)
                    {
                        // Already exists so return it
                        return id;
                    }
                }

                // It doesn't match an existing value so it's a new one. Use an unused ID.
                var possibleId = InitialIdValue;

                while (_subscriptions.ContainsKey(possibleId))
                {
                    possibleId++;
                }

                subscription.Id = possibleId;
                _subscriptions.Add(subscription.Id, subscription);

                return possibleId;
            }
            catch (Exception e)
            {
                OfficeLogger.Error("Unable to add to subscriptions database: " + e);
            }

            return 0;
        }

        /// <summary>
        /// Attempt to unsubscribe from a calendar.
        /// </summary>
        /// <param name="id">The ID of the calendar to unsubscribe from.</param>
        public void Unsubscribe(int id)
        {
            try
            {
                // Removing an absent ID is a no-op. The history for this ID is dropped on the next
                // history export, because PruneHistory skips IDs that are no longer subscribed.
                _subscriptions.Remove(id);
            }
            catch (Exception e)
            {
                OfficeLogger.Error("Unable to add to subscriptions database: " + e);
            }
        }

        /// <summary>
        /// Returns null for empty input. Otherwise it tries the current SubscriptionData shape
        /// first, then falls back to the old bare-list format. As a side effect it sets
        /// HasOldSubscription.
        /// </summary>
        public IList<Subscription> Read(string json)
        {
            if (string.IsNullOrEmpty(json))
                return null;

            SubscriptionData data;

            try
            {
                data = JsonConvert.DeserializeObject<SubscriptionData>(json);
                _hasOldSubscription = false;
            }
            catch (JsonSerializationException)
            {
                // The flag makes Load re-save in the current format once the migration succeeds.
                _hasOldSubscription = true;
                data = new SubscriptionData
                {
                    Subscriptions = new List<Subscription>()
                };

                // If we're here, we are probably reading an old subscription format from before 2016.71.1.0.
                // Convert it to the latest, which is the above class.
                var oldSubscriptionTable = JsonConvert.DeserializeObject<IList<OldSubscription>>(json);
                foreach (var oldSubscriptionEntry in oldSubscriptionTable)
                {
                    var convertedCalendarPath = _context.Application.GetFolder(oldSubscriptionEntry.CalendarPath);
                    if (convertedCalendarPath == null)
                    {
                        // Any one unresolvable calendar path abandons the whole migration rather
                        // than keeping a partial list. Load then sees null and starts with an
                        // empty set.
                        data.Subscriptions = null; // Break if conversion fails
                        OfficeLogger.Error("Subscription migration aborted: Could not convert calendar path " +
                                           $"{oldSubscriptionEntry.CalendarPath} to its related keys.");
                        break;
                    }

                    var newSubscriptionEntry = new Subscription()
                    {
                        Id = oldSubscriptionEntry.Id,
                        Calendar = OutlookCalendarKey.Create(convertedCalendarPath),
                        Owner = oldSubscriptionEntry.Owner,
                        Link = oldSubscriptionEntry.Link
                    };

                    data.Subscriptions.Add(newSubscriptionEntry);
                }
            }

            return data.Subscriptions;
        }

        /// <summary>
        /// Load the subscriptions database into memory.
        /// </summary>
        public void Load()
        {
            // Load runs only once per instance. Later calls keep the in-memory state, including
            // unsaved changes.
            if (IsInited)
                return;

            try
            {
                IList<Subscription> subs = null;
                var offlineStorage = new OfflineAppStorage(DatabaseRelativePath);

                // Before v2016.10.1.2 (2019-10-06), database was located in %LocalAppData%BelreVo\Cache\Chronos\SyncDatabase.json 
                // This code will convert the old (deprecated) database into the new location and delete the old one
                if (File.Exists(_oldDatabasePath))
                {
                    using (StreamReader file = File.OpenText(_oldDatabasePath))
                    {
                        var serializer = new JsonSerializer();
                        subs = (List<Subscription>) serializer.Deserialize(file, typeof(List<Subscription>));
                    }

                    var subString = JsonConvert.SerializeObject(subs);
                    // The old file is deleted only after its contents were written to the new
                    // location. If the write throws, the old file stays for the next attempt.
                    if (!string.IsNullOrEmpty(subString))
                    {
                        offlineStorage.WriteFile(DatabaseFilename, subString);
                        File.Delete(_oldDatabasePath);
                    }

                    // The migrated list is discarded so that both paths go through Read and its
                    // format handling.
                    subs = null; // zero the list since we will read the new database
                }

                var json = offlineStorage.ReadFile(DatabaseFilename);
                subs = Read(json);

                // The dictionary is created before the empty check, so an empty or missing
                // database still counts as initialised.
                _subscriptions = new Dictionary<int, Subscription>();
                if (subs == null || subs.Count <= 0)
                    return;

                // possibleId is not reset between entries. Each entry stored with Id 0 takes the
                // next free number. For example, three zero-ID entries with no others present
                // become 1, 2 and 3.
                var possibleId = InitialIdValue;

                foreach (var sub in subs)
                {
                    if (sub.Id == 0)
                    {
                        // Assign a generated Id.
                        while (_subscriptions.ContainsKey(possibleId) || subs.Any(s => s.Id == possibleId))
                        {
                            possibleId++;
                        }

                        sub.Id = possibleId;
                    }

                    _subscriptions.Add(sub.Id, sub);
                }

                // The upgraded data is written back so the old format is not converted again on
                // the next start.
                if (_hasOldSubscription && _subscriptions.Count >= 1)
                {
                    // Ensure it's saved again after upgrade.
                    Save();
                }
            }
            catch (Exception e)
            {
                OfficeLogger.Error("Unable to load subscriptions database: " + e);
            }
        }

        /// <summary>
        /// Save the subscriptions database.
        /// </summary>
        public void Save()
        {
            try
            {
                var output = new SubscriptionData
                {
                    Subscriptions = new List<Subscription>(_subscriptions.Values)
                };

                var subString = JsonConvert.SerializeObject(output);
                // Writes are skipped only when serialisation produces nothing, so an empty
                // dictionary still overwrites the file.
                if (string.IsNullOrEmpty(subString))
                    return;

                var offlineStorage = new OfflineAppStorage(DatabaseRelativePath);
                offlineStorage.WriteFile(DatabaseFilename, subString);
            }
            catch (Exception e)
            {
                OfficeLogger.Error("Unable to save subscriptions database: " + e);
            }
        }

        /// <summary>
        /// Rebuilds the history through AddSubscription instead of using the deserialised object
        /// directly, so every set is created by SubscriptionHistory itself. On failure the field
        /// stays null and callers retry on their next use.
        /// </summary>
        private void ImportHistory()
        {
            try
            {
                var history = new SubscriptionHistory();
                var offlineStorage = new OfflineAppStorage(DatabaseRelativePath);
                var subString = offlineStorage.ReadFile(HistoryFilename);

                if (!string.IsNullOrEmpty(subString))
                {
                    var subHistory = JsonConvert.DeserializeObject<SubscriptionHistory>(subString);
                    if (subHistory.Entries != null)
                    {
                        foreach (var id in subHistory.Entries.Keys)
                        {
                            var entry = history.AddSubscription(id, null);
                            foreach (var subEvent in subHistory.Entries[id])
                            {
                                entry.Add(subEvent);
                            }
                        }
                    }
                }

                _subscriptionHistory = history;
            }
            catch (Exception e)
            {
                OfficeLogger.Error("Unable to load subscriptions history: " + e);
            }
        }

        /// <summary>
        /// Drops history for unknown IDs and caps each remaining ID at 12 events. Sets of 12 or
        /// fewer are kept as they are.
        /// </summary>
        private void PruneHistory()
        {
            // No entries to prune
            if (_subscriptionHistory == null ||
                !IsInited)
            {
                return;
            }

            var newHistory = new SubscriptionHistory();

            foreach (var id in _subscriptionHistory.Entries.Keys)
            {
                if (!_subscriptions.ContainsKey(id))
                {
                    continue;
                }

                var entries = _subscriptionHistory.Entries[id];
                // Twelve is the per-subscription cap. Both this check and the countdown below rely
                // on it, so change them together.
                if (entries.Count <= 12)
                {
                    newHistory.AddSubscription(id, entries);
                    continue;
                }

                // With more than 12 events, the first 11 in enumeration order are kept. The 12th
                // slot gets either the 12th or the 13th event, and the rest are discarded. For
                // example, 20 events become 12.
                var all = true;
                var remainingEntries = 12;
                SubscriptionHistoryEntry lastBeforeError = null;
                var previousStage = CalendarUpdateProcessStage.Invalid;

                var entry = newHistory.AddSubscription(id, null);

                foreach (var subEvent in entries)
                {
                    // Track whether the stages stayed the same so far
                    if (all)
                    {
                        // all stays true only if the first 12 events share one stage and the 13th
                        // has a different stage.
                        if (remainingEntries == 0)
                        {
                            all = subEvent.Stage != previousStage;
                        }
                        else if (remainingEntries != 12)
                        {
                            all = subEvent.Stage == previousStage;
                        }
                    }

                    // Add events
                    if (remainingEntries >= 2)
                    {
                        entry.Add(subEvent);
                    }
                    else if (remainingEntries == 1)
                    {
                        lastBeforeError = subEvent;
                    }
                    else if (remainingEntries == 0)
                    {
                        // When the first 12 events share a stage and the 13th differs, the 13th
                        // event takes the last slot. Otherwise the 12th event is kept.
                        if (!all && lastBeforeError != null)
                        {
                            entry.Add(lastBeforeError);
                            break;
                        }
                        entry.Add(subEvent);
                        break;
                    }

                    previousStage = subEvent.Stage;
                    remainingEntries--;
                }
            }

            // The history is replaced as a whole, so entries for removed subscriptions disappear
            // from the saved file as well.
            _subscriptionHistory = newHistory;
        }

        /// <summary>
        /// Trim the history database of any excess elements.
        /// </summary>
        private void ExportHistory()
        {
            try
            {
                // Only keep the amount of history we need to fit in the maximum number of entries
                PruneHistory();

                var subString = JsonConvert.SerializeObject(_subscriptionHistory);
                var offlineStorage = new OfflineAppStorage(DatabaseRelativePath);
                offlineStorage.WriteFile(HistoryFilename, subString);
            }
            catch (Exception e)
            {
                OfficeLogger.Error("Unable to write subscriptions history: " + e);
            }
        }

        public ISet<SubscriptionHistoryEntry> FetchHistory(int subscriptionId)
        {
            ISet<SubscriptionHistoryEntry> entries = null;

            if (_subscriptionHistory == null)
            {
                ImportHistory();
            }

            // Returns null when the history cannot be loaded or when the subscription has no
            // recorded events.
            _subscriptionHistory?.Entries.TryGetValue(subscriptionId, out entries);

            return entries;
        }

        public void RegisterEventInHistory(int subscriptionId, SubscriptionHistoryEntry entry)
        {
            if (_subscriptionHistory == null)
            {
                ImportHistory();

                if (_subscriptionHistory == null)
                {
                    return; // Just fail, nothing we can do if we can't get the saved file.
                }
            }

            ISet<SubscriptionHistoryEntry> newSet;
            // Unseen subscription IDs get a set created on first use.
            if (!_subscriptionHistory.Entries.ContainsKey(subscriptionId))
            {
                newSet = _subscriptionHistory.AddSubscription(subscriptionId, null);
            }
            else
            {
                newSet = _subscriptionHistory.Entries[subscriptionId];
            }

            // Adding an entry that is already in the set has no effect. Each registration rewrites
            // and prunes the whole history file.
            newSet.Add(entry);
            ExportHistory();
        }

        /// <summary>
        /// Try to obtain stored states from the database.
        /// </summary>
        /// <returns>A <see cref="bool">boolean</see> indicating if the load was successful.</returns>
        public bool TryLoadStates()
        {
            // States are loaded once. After that, the in-memory dictionary is used until it is
            // saved.
            if (_states != null)
            {
                return true;
            }

            try
            {
                var offlineStorage = new OfflineAppStorage(DatabaseRelativePath);
                var json = offlineStorage.ReadFile(StateFilename);

                // A missing or empty file starts an empty store, which still counts as a
                // successful load.
                _states = string.IsNullOrEmpty(json) ? new Dictionary<string, string>() : JsonConvert.DeserializeObject<Dictionary<string, string>>(json);
            }
            catch (Exception e)
            {
                OfficeLogger.Error("Unable to load states: " + e);
                return false;
            }

            return true;
        }

        /// <summary>
        /// Save states previously obtained from the database.
        /// </summary>
        /// <returns>A <see cref="bool">boolean</see> indicating if the write was successful.</returns>
        public bool SaveStates()
        {
            // Returns false without writing when TryLoadStates has not succeeded, so an unloaded
            // store never overwrites the file.
            if (_states == null)
            {
                return false;
            }

            try
            {
                var json = JsonConvert.SerializeObject(_states);
                var offlineStorage = new OfflineAppStorage(DatabaseRelativePath);
                offlineStorage.WriteFile(StateFilename, json);
            }
            catch (Exception e)
            {
                OfficeLogger.Error("Unable to write states: " + e);
                return false;
            }

            return true;
        }

        public void WriteState(KeyValuePair<string, string> pair)
        {
            // Writes are silently ignored until TryLoadStates succeeds. Changes stay in memory
            // until SaveStates is called.
            if (_states == null)
            {
                return;
            }

            if (_states.ContainsKey(pair.Key))
            {
                _states[pair.Key] = pair.Value;
            }
            else
            {
                _states.Add(pair);
            }
        }

        public IDictionary<string, string> ReadStates(IList<string> searchKeys)
        {
            // An empty store or a missing key list returns null, not an empty dictionary.
            if (searchKeys == null || _states == null || _states.Count == 0)
            {
                return null;
            }

            IDictionary<string, string> values = new Dictionary<string, string>();

            foreach (var key in searchKeys)
            {
                if (_states.Keys.Contains(key))
                {
                    values.Add(key, _states[key]);
                }
            }

            // Null also means none of the requested keys were found.
            return values.Count > 0 ? values : null;
        }

        /// <summary>
        /// Keys that are not present are skipped and count as success. False is returned only for a
        /// missing list, an empty store, or a failed removal.
        /// </summary>
        public bool DeleteStates(IList<string> excessKeys)
        {
            if (excessKeys == null || _states == null || _states.Count == 0)
            {
                return false;
            }

            var status = true;
            foreach (var key in excessKeys)
            {
                if (_states.Keys.Contains(key) && !_states.Remove(key))
                {
                    status = false;
                }
            }

            return status;
        }

        private void OnDispose()
        {
            // Clears only the static reference. The next GetInstance builds a fresh instance that
            // must Load again.
            _subscriptionManager = null;
        }

        public void Dispose()
        {
            // Extra Dispose calls after the count reaches zero are ignored, so the count never
            // goes negative.
            if (_refCount <= 0)
            {
                return;
            }

            _refCount--;

            if (_refCount == 0)
            {
                OnDispose();
            }
        }
    }
}
