/*
 * Keeps a per-user record, stored as JSON in one registry value, of which add-ins were re-enabled
 * for which Office app and when. An add-in is frozen once it has been re-enabled too often within
 * the retention window. FromRegistry loads and checks the record, AddEntry prunes, appends,
 * possibly freezes and writes back, and ShouldIgnore lets callers skip frozen add-ins. A change in
 * the program's major.minor version discards the stored record.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using BelreVo.Utilities.Atlas;
using Newtonsoft.Json;

namespace ZalleVia
{
    /// <summary>
    /// Opt-in serialization means only the three [JsonProperty] fields are written; the accessor
    /// properties and statics are not.
    /// </summary>
    [JsonObject(MemberSerialization.OptIn)]
    [Serializable]
    public class ReenableHistory
    {
        [JsonProperty] List<HistoryEntry> _entries = new List<HistoryEntry>();
        [JsonProperty] List<string> _frozenAddins = new List<string>();
        [JsonProperty] string _assemblyVersion = "";
        
        internal List<HistoryEntry> Entries => _entries;
        internal List<string> FrozenAddins => _frozenAddins;
        internal string AssemblyVersion => _assemblyVersion;

        internal static string TestRegString { get; set; }
        const string HistoryRegValue = "History";
        static string _hardCodedAssemblyVersion;

        protected ReenableHistory() { }

        public static ReenableHistory FromRegistry()
        {
            var hist = FromJson(GetRegString());
            string assemblyString = GetAssemblyString();
            if (string.IsNullOrEmpty(assemblyString))
            {
                return hist ?? new ReenableHistory();
            }
            
            // A missing or different stored version, such as 3.6 stored while 3.7 runs, yields a
            // fresh history with no entries or frozen add-ins, stamped with the current version;
            // it is saved only when something later calls PersistToRegistry.
            if (string.IsNullOrEmpty(hist?.AssemblyVersion) || hist.AssemblyVersion != assemblyString)
            {
                Log.Debug("ZalleVia has re-enabled all BelreVo addins.");
                return new ReenableHistory {_assemblyVersion = assemblyString};
            }

            // Pruning here happens in memory only; the registry keeps the old entries until the
            // next write.
            hist.RemoveOldHistoryEntries();
            return hist;
        }

        public virtual bool HasIgnoredAddin()
        {
            return _frozenAddins.Any();
        }

        public void ClearAllHistory()
        {
            _entries.Clear();
            _frozenAddins.Clear();
            PersistToRegistry();
        }

        internal virtual void PersistToRegistry()
        {
            RegistryHelper.SetRegistryStringSetting(Settings.ZalleViaRegistryFolder, HistoryRegValue, ToJson());
        }

        internal static string GetRegString()
        {
            // A non-null TestRegString replaces the registry read entirely.
            return TestRegString ?? RegistryHelper.GetRegistryStringSetting(Settings.ZalleViaRegistryFolder, HistoryRegValue, "");
        }

        string ToJson()
        {
            return JsonConvert.SerializeObject(this);
        }

        static ReenableHistory FromJson(string json)
        {
            return JsonConvert.DeserializeObject<ReenableHistory>(json);
        }

        void RemoveOldHistoryEntries()
        {
            _entries = _entries.Where(entry => !ExceedsThreshold(entry.EnableDate)).ToList();
        }

        /// <summary>
        /// With DaysToKeepHistory at 2, an entry from three days ago gives Days 3 &gt; 2 and is
        /// dropped, while one from two days ago is kept; dates later than today never exceed the
        /// threshold.
        /// </summary>
        static bool ExceedsThreshold(DateTime testDate)
        {
            var today = DateTime.Today;
            return today > testDate && (today - testDate).Days > Settings.DaysToKeepHistory;
        }

        public virtual bool ShouldIgnore(DisabledEntry entry)
        {
            return IsFrozen(entry.AppIdForHistory, entry.AddinFilename);
        }

        bool IsFrozen(string officeAppId, string addinName)
        {
            return _frozenAddins.Contains(GetKey(officeAppId, addinName), StringComparer.OrdinalIgnoreCase);
        }

        /// <summary>
        /// Frozen keys are the add-in filename, a hyphen and the app id, compared
        /// case-insensitively by IsFrozen.
        /// </summary>
        static string GetKey(string officeAppId, string addinName)
        {
            return addinName + "-" + officeAppId;
        }

        bool ShouldBeFrozen(string officeAppId, string addinName)
        {
            // With the default threshold of 4, the fourth re-enable of the same add-in for the
            // same app within the retention window freezes it.
            return MatchingEntries(officeAppId, addinName).Count >= Settings.RepeatEnableThreshold;
        }

        public virtual void AddEntry(DisabledEntry entry)
        {
            // every time something is added, first remove old things, that way if someone has been
            // running the program for months, it can refresh itself. It also makes it so that the only
            // way for something to get to be permanently enabled is through the double-click ignore event.
            //
            // also note that this function will never get called if something has been accidentally re-enabled
            // during an Excel session and the Registry entry deleted. 
            RemoveOldHistoryEntries();

            string officeAppId = entry.AppIdForHistory;
            string addinName = entry.AddinFilename;

            // A frozen add-in returns early without recording or persisting anything, which also
            // keeps duplicate keys out of _frozenAddins.
            if (IsFrozen(officeAppId, addinName))
            {
                return;
            }

            _entries.Add(new HistoryEntry(officeAppId, addinName));

            if (ShouldBeFrozen(officeAppId, addinName))
            {
                _frozenAddins.Add(GetKey(officeAppId, addinName));
            }
            PersistToRegistry();
        }

        List<HistoryEntry> MatchingEntries(string officeAppId, string addinName)
        {
            return _entries.Where(entry => entry.OfficeAppId.Equals(officeAppId, StringComparison.OrdinalIgnoreCase) &&
                                       entry.AddinName.Equals(addinName, StringComparison.OrdinalIgnoreCase))
                       .ToList();
        }

#pragma warning disable 612
        internal static string GetAssemblyString()
        {
            if (_hardCodedAssemblyVersion != null)
            {
                return _hardCodedAssemblyVersion;
            }
            return GetExecutingAssemblyVersion();
        }

        internal static void SetCurrentAssemblyVersion(string version)
        {
            _hardCodedAssemblyVersion = version;
        }

        internal static string GetExecutingAssemblyVersion()
        {
            try
            {
                var assemblyVersion = Assembly.GetExecutingAssembly().GetName().Version;
                return string.Format("{0}.{1}", assemblyVersion.Major, assemblyVersion.Minor);
            }
            catch
            {
                Log.Error("ZalleVia failed to get its Assembly Version. Assembly Version will not be updated.");
                return "";
            }
        }
#pragma warning restore
    }

    /// <summary>
    /// Default member serialization applies here, so all three public fields are written;
    /// EnableDate is DateTime.Today, a midnight value, so age is counted in whole days.
    /// </summary>
    [JsonObject]
    [Serializable]
    class HistoryEntry
    {
        public string AddinName;
        public string OfficeAppId;
        public DateTime EnableDate;

        public HistoryEntry(string officeAppId, string addinName)
        {
            AddinName = addinName;
            OfficeAppId = officeAppId;
            EnableDate = DateTime.Today;
        }
    }
}
