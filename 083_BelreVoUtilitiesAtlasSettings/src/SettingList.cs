using Newtonsoft.Json;
using System.Collections.Generic;
using System.Data;
using System.Linq;

namespace BelreVo.Utilities.Atlas.Settings
{
    /// <summary>
    /// This class represents a list of Settings.
    ///
    ///  - In other words, the Setting class represents a Setting,
    ///    while this class (SettingList) represents a list of zero or more
    ///    Settings, keyed by name.
    /// </summary>
    [JsonObject(MemberSerialization.OptIn)]
    public class SettingList : IEnumerable<Setting>
    {

        //Required = Required.Always requires the settings dictionary to be present
        //  when deserializing this object.
        [JsonProperty(Required = Required.Always)]
        private readonly Dictionary<string, Setting> _settings = new Dictionary<string, Setting>();


        ///<summary>
        /// Initializes an empty list of settings.
        ///</summary>
        public SettingList() { }

        /// <summary>
        /// Keeps the given dictionary without copying it. Callers pass only freshly built ones.
        /// </summary>
        private SettingList(Dictionary<string, Setting> dictionary)
        {
            _settings = dictionary;
        }

        /// <summary>
        /// Builds a SettingList from a database table
        /// </summary>
        /// <param name="table">
        /// The database table, which is an enumerable of DataRow objects.
        /// Each DataRow is expected to have two fields: "Address" and "Value"          
        /// </param>
        public static SettingList FromDataTable(IEnumerable<DataRow> table)
        {
            // Field<string> yields null for DBNull. A row without these columns throws, and
            // duplicate Address values throw in FromSettings.
            var settings = table.Select(row => new Setting(row.Field<string>("Address"), row.Field<string>("Value")));
            return FromSettings(settings);
        }

        /// <summary>
        /// Builds a SettingList from an enumerable of Setting objects
        /// </summary>
        /// <param name="settings">The enumerable of Setting objects</param>
        public static SettingList FromSettings(IEnumerable<Setting> settings)
        {
            if (settings == null)
            {
                return new SettingList();
            }
            // ToDictionary throws on a duplicate or null Name. Each item is copied, so later
            // changes to the inputs do not reach this list.
            return new SettingList(settings.ToDictionary(
                item => item.Name, 
                item => new Setting(item.Name, item.Value)));
        }

        /// <summary>
        /// Builds a SettingList from a name-value dictionary
        /// </summary>
        public static SettingList FromNameValueDictionary(Dictionary<string, string> nameValueDictionary)
        {
            if (nameValueDictionary == null)
            {
                return new SettingList();
            }
            return new SettingList(nameValueDictionary.ToDictionary(
                item => item.Key,
                item => new Setting(item.Key, item.Value)));
        }

        public string ToJson()
        {
            // Writes a plain JSON array of settings, the same shape FromJson reads back. The
            // JsonProperty on _settings plays no part in this path.
            return JsonConvert.SerializeObject(_settings.Values, Formatting.Indented);
        }

        public static SettingList FromJson(string settingListJson)
        {
            // Null or empty text gives an empty list. The JSON literal null deserializes to null,
            // which FromSettings also maps to an empty list.
            if (string.IsNullOrEmpty(settingListJson))
            {
                return new SettingList();
            }
            return FromSettings(JsonConvert.DeserializeObject<List<Setting>>(settingListJson));
        }

        /// <summary>
        /// Order follows the Dictionary, which is not guaranteed to be insertion order.
        /// </summary>
        public IEnumerator<Setting> GetEnumerator()
        {
            return _settings.Values.GetEnumerator();
        }

        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }

        public string GetSettingValue(string name)
        {
            Setting value = null;
            // Returns null both for a missing name and for a stored null value. Use GetSetting to
            // tell the two apart.
            return _settings.TryGetValue(name, out value) ? value.Value : null;
        }

        public Setting GetSetting(string name)
        {
            Setting value = null;
            return _settings.TryGetValue(name, out value) ? value : null;
        }

        public void AddSetting(string name, string value)
        {
            // Replaces any existing entry of the same name, so adding a name twice keeps only the
            // last value.
            if (_settings.ContainsKey(name)) _settings.Remove(name);
            _settings.Add(name, new Setting(name, value));
        }

        public void DeleteSetting(string name)
        {
            // A missing name is ignored rather than treated as an error.
            if (_settings.ContainsKey(name))
            {
                _settings.Remove(name);
            }
        }
    }
}
