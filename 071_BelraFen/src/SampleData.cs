/*
 * Serves settings sections from memory, keyed by layer path strings. The single instance loads
 * them once from the JSON file named by Config.JsonFile. Later puts replace sections in memory
 * only. Reads map the ResolvedDefault layer to the compound defaults path and every other layer to
 * the customizations path, so a section stored by PutSection is read back by any layer except
 * ResolvedDefault.
 */
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using BelreVo.Utilities.Atlas;
using Newtonsoft.Json;

namespace BelraFen
{
    /// <summary>
    /// The settings store of the diagnostic service "Mock" (Diagnostic value Service): sections kept in
    /// memory by their layer path, first read from the JSON file that the Diagnostic value JsonFile
    /// names ({ "layer path": { "Data/Name": "value", "Metadata/LastUpdate": "..." } }).
    /// </summary>
    public class SampleData : ISettingsStore
    {
        private static SampleData _instance;

        private readonly ConcurrentDictionary<string, Dictionary<string, string>> _sections =
            new ConcurrentDictionary<string, Dictionary<string, string>>();

        public static SampleData Instance()
        {
            // Created on the first call and returned unchanged by every later call.
            return _instance ?? (_instance = new SampleData(Config.JsonFile));
        }

        private SampleData(string jsonFile)
        {
            // An empty name or a missing file leaves the store empty, so every read finds no
            // section.
            if (string.IsNullOrEmpty(jsonFile) || !File.Exists(jsonFile))
            {
                Log.Warn("No sample settings file: " + jsonFile);
                return;
            }
            var sections = JsonConvert.DeserializeObject<Dictionary<string, Dictionary<string, string>>>(File.ReadAllText(jsonFile));
            foreach (var section in sections)
            {
                // Each top-level JSON key is stored exactly as written. Defaults must therefore
                // use the whole joined key, such as "global;client/S;client/S/group/G".
                _sections[section.Key] = section.Value;
            }
        }

        public string GetTimestamp(SettingsLayer layerId, SettingsPath path)
        {
            Dictionary<string, string> section;
            string timestamp = null;
            if (_sections.TryGetValue(LayerPath(layerId, path), out section))
            {
                // Null comes back when either the section or its timestamp entry is absent.
                section.TryGetValue(Constants.Timestamp, out timestamp);
            }
            return timestamp;
        }

        public SettingsSection GetSection(SettingsLayer layerId, SettingsPath path, bool promptToLogIn = false)
        {
            Dictionary<string, string> section;
            // A missing section passes null to SettingsSection.
            _sections.TryGetValue(LayerPath(layerId, path), out section);
            return new SettingsSection(section, layerId);
        }

        public void PutSection(SettingsSection section, SettingsPath path)
        {
            // Always stored under the user's customizations path, whatever layer the section came
            // from.
            _sections[path.Customizations] = section.CopyOfData;
        }

        public void ClearCache()
        {
        }

        private static string LayerPath(SettingsLayer layerId, SettingsPath path)
        {
            // Example: for serial S with no group, ResolvedDefault gives "global;client/S" and any
            // other layer gives "client/S/user/<name>".
            return layerId == SettingsLayer.ResolvedDefault ? path.Defaults : path.Customizations;
        }
    }
}
