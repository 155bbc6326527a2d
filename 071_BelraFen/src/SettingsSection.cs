/*
 * Stores one layer of settings as a concurrent string map: setting values live under keys prefixed
 * with Data/, and bookkeeping lives under Metadata/ keys. Public methods take unprefixed names and
 * add or strip the prefix themselves. Each change that really adds, alters or removes a setting
 * refreshes the LastUpdate timestamp, kept both in Metadata and in the map. GetSyncState compares
 * that timestamp with a server's to decide which side is newer.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using BelreVo.Utilities.Atlas;
using BelraFen.Contracts;
using Newtonsoft.Json;

namespace BelraFen
{
    [JsonObject(MemberSerialization.OptIn)]
    public class SettingsSection
    {
        [JsonProperty("Data", Required = Required.Always)]
        private readonly ConcurrentDictionary<string, string> _data;

        public int Count
        {
            get { return _data?.Count ?? 0; }
        }

        /// <summary>
        /// A snapshot copy; the enumerating methods below work on it so they never iterate the live
        /// map.
        /// </summary>
        public Dictionary<string, string> CopyOfData
        {
            get { return new Dictionary<string, string>(_data); }
        }

        [JsonProperty]
        public SettingsMetadata Metadata = new SettingsMetadata();

        [JsonProperty]
        public SettingsLayer Layer;

        /// <summary>
        /// Copies the given values, so later edits to the caller's dictionary don't reach this
        /// section, and a null dictionary yields an empty one. Stored LastUpdate and Group entries
        /// are lifted into Metadata without bumping the timestamp.
        /// </summary>
        public SettingsSection(Dictionary<string, string> values, SettingsLayer layer)
        {
            _data = values == null
                        ? new ConcurrentDictionary<string, string>()
                        : new ConcurrentDictionary<string, string>(values);
            Layer = layer;

            string timestamp;
            if (_data.TryGetValue("Metadata/LastUpdate", out timestamp))
            {
                SetTimestamp(timestamp);
            }

            string groupName;
            if (_data.TryGetValue("Metadata/Group", out groupName))
            {
                Metadata.GroupName = groupName;
                _data["Metadata/Group"] = groupName;
            }
        }

        public SettingsSection Duplicate()
        {
            return new SettingsSection(CopyOfData, Layer);
        }

        /// <summary>
        /// Writing the same value again returns early, so the timestamp only moves on a real
        /// change.
        /// </summary>
        public virtual void AddSetting(string name, string value)
        {
            string oldValue;
            if (_data.TryGetValue(Prefix(name), out oldValue))
            {
                if (value == oldValue) return;
            }
            _data[Prefix(name)] = value;

            Changed();
        }

        public void UpdateTimestamp()
        {
            SetTimestamp(DateTimeProvider.UtcNow);
        }

        public DateTime? Timestamp
        {
            get { return Metadata.LastUpdate; }
        }

        public virtual string GetSettingValue(string name)
        {
            string value;
            _data.TryGetValue(Prefix(name), out value);
            return value;
        }

        /// <summary>
        /// Startswith Col deletes Data/Col1 and Data/Color. An empty string deletes every Data/ key
        /// but leaves Metadata/ keys alone.
        /// </summary>
        public virtual void DeleteMatchingSettings(string startsWith)
        {
            var nameToDelete = Prefix(startsWith);
            var settingsToDelete = CopyOfData.Where(item => item.Key.StartsWith(nameToDelete)).Select(item => item.Key).ToArray();
            RemoveSettingsByKey(settingsToDelete);
        }

        public virtual void DeleteSingleSetting(string name)
        {
            if (string.IsNullOrEmpty(name))
            {
                Log.Warn(BlankOrNull(name) + " name parameter passed to DeleteSingleSetting");
                return;
            }
            RemoveSettingsByKey(new[] { Prefix(name) });
        }

        private string BlankOrNull(string input)
        {
            if (input == null) return "null";
            return input == "" ? "blank" : "non-blank";
        }

        /// <summary>
        /// Merges both sections' entries under Data/ plus startsWith and returns unprefixed names.
        /// When both hold a key, list1's value wins, because its pairs come first and each lookup
        /// group keeps its first pair.
        /// </summary>
        public static Dictionary<string, string> GetMatchingSettings(string startsWith, SettingsSection list1,
                                                                     SettingsSection list2)
        {
            var lists = new List<Dictionary<string, string>>();
            lists.Add(list1.CopyOfData);
            lists.Add(list2.CopyOfData);

            var prefixedName = Prefix(startsWith);

            return lists.SelectMany(dict => dict)
                        .Where(item => item.Key.StartsWith(prefixedName, StringComparison.CurrentCulture))
                        .ToLookup(pair => pair.Key, pair => pair)
                        .Select(group => group.First()).ToDictionary(pair => StripPrefix(pair.Key), pair => pair.Value);
        }

        public Dictionary<string, string> GetSettingsAsDictionary()
        {
            // Only Data/ keys pass, so the Metadata/LastUpdate entry never appears in the result.
            var dictionary = CopyOfData.Where(item => item.Key.StartsWith("Data/")).ToDictionary(
                pair => StripPrefix(pair.Key), pair => pair.Value);
            return dictionary;
        }

        /// <summary>
        /// Both timestamps missing gives Indeterminate. A single missing one counts as
        /// DateTime.MinValue, so a local section without a timestamp against a later server
        /// timestamp yields ServerIsNewer.
        /// </summary>
        public virtual SyncState GetSyncState(DateTime? server)
        {
            var local = Timestamp;
            if (local == null && server == null) return SyncState.Indeterminate;
            if (server == null) server = DateTime.MinValue;
            if (local == null) local = DateTime.MinValue;
            switch (Math.Sign(local.Value.CompareTo(server.Value)))
            {
                case -1:
                    return SyncState.ServerIsNewer;
                case 0:
                    return SyncState.InSync;
                case 1:
                    return SyncState.LocalIsNewer;
                default:
                    return SyncState.Indeterminate;
            }
        }

        /// <summary>
        /// Changed runs once, and only if at least one key was really present, so deleting absent
        /// keys leaves the timestamp alone.
        /// </summary>
        private void RemoveSettingsByKey(IEnumerable<string> settingsToDelete)
        {
            var wasChanged = false;
            foreach (var key in settingsToDelete)
            {
                string value;
                if (_data.TryRemove(key, out value))
                {
                    wasChanged = true;
                }
            }
            if (wasChanged) Changed();
        }

        private void Changed()
        {
            UpdateTimestamp();
        }

        private void SetTimestamp(DateTime timeStamp)
        {
            SetTimestamp(SettingsMetadata.DateTimeUtcToString(timeStamp));
        }

        private void SetTimestamp(string timestamp)
        {
            Metadata.SetTimestamp(timestamp);
            // Writing the string into the map too means Duplicate and serialized data carry the
            // timestamp along.
            _data["Metadata/LastUpdate"] = timestamp;
        }

        public string GroupName
        {
            get { return Metadata.GroupName; }
        }

        private static string Prefix(string settingName)
        {
            return "Data/" + settingName;
        }

        private static string StripPrefix(string prefixedName)
        {
            return prefixedName.Substring("Data/".Length);
        }

        /// <summary>
        /// The clock behind UpdateTimestamp; it is internal so code in the assembly can substitute
        /// it.
        /// </summary>
        internal IDateTimeProvider DateTimeProvider = new DefaultDateTimeProvider();
    }
}
