// The program's configuration of its online components (OnlineComponentsAPI), written from its
// callers. The user's current configuration is the file OnlineComponents.ini in the BelreVo folder
// of FDSFileLocations: a section per component GUID, whose PATH names the component's file,
// relative to the program's folder unless it is absolute. The section [HEADER] describes the
// configuration itself (VERSION, FRAMEWORKVERSION). The updater puts a configuration that it has
// downloaded and not yet applied beside it, as PendingUpgrade.ini.
using System;
using System.Collections.Generic;
using System.IO;
using System.Runtime.InteropServices;
using BelreVo.Interop.FDSSettingsDLL;

namespace BelreVo.Interop.OnlineComponentsAPI
{
    /// <summary>
    /// Coclass interface of ConfigFileClass.
    /// </summary>
    [ComImport, Guid("EF43AB6E-72A7-4C51-A353-F967AB429078"), CoClass(typeof(ConfigFileClass))]
    public interface ConfigFile : IConfigFile
    {
    }

    [Guid("EF43AB6D-72A7-4C51-A353-F967AB429078")]
    [ClassInterface(ClassInterfaceType.None)]
    [ComVisible(true)]
    public class ConfigFileClass : ConfigFile
    {
        private const string CurrentConfigFile = "OnlineComponents.ini";
        private const string PendingUpgradeConfigFile = "PendingUpgrade.ini";
        private const string HeaderSection = "HEADER";

        private readonly Dictionary<string, Dictionary<string, string>> _sections =
            new Dictionary<string, Dictionary<string, string>>(StringComparer.OrdinalIgnoreCase);

        /// <summary>
        /// Reads the user's current configuration. A missing file throws FileNotFoundException
        /// when it must exist, and otherwise leaves the configuration empty.
        /// </summary>
        public void LoadFromUsersCurrentConfig(bool mustExist)
        {
            Load(CurrentConfigFile, mustExist);
        }

        /// <summary>
        /// Reads the configuration that the updater downloaded and has not applied yet; throws
        /// FileNotFoundException when there is none.
        /// </summary>
        public void LoadPendingUpgradeConfig()
        {
            Load(PendingUpgradeConfigFile, true);
        }

        /// <summary>
        /// A value of the configuration's header, or an empty string when it has none.
        /// </summary>
        public string GetHeaderKeyValue(string key)
        {
            return GetKeyValue(HeaderSection, key);
        }

        private void Load(string fileName, bool mustExist)
        {
            _sections.Clear();
            var file = Path.Combine(new FDSFileLocationsClass().getFileLocationsDirectory("BelreVoDir"), fileName);
            if (!File.Exists(file))
            {
                if (mustExist)
                    throw new FileNotFoundException("No configuration of the online components", file);
                return;
            }

            Dictionary<string, string> section = null;
            foreach (var raw in File.ReadAllLines(file))
            {
                var line = raw.Trim();
                if (line.StartsWith("[") && line.EndsWith("]"))
                {
                    section = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
                    _sections[line.Substring(1, line.Length - 2).Trim()] = section;
                }
                else if (section != null && line.IndexOf('=') > 0)
                {
                    var at = line.IndexOf('=');
                    section[line.Substring(0, at).Trim()] = line.Substring(at + 1).Trim();
                }
            }
        }

        /// <summary>
        /// The GUIDs of the components the configuration names, as its sections are written.
        /// </summary>
        public Array GetGuids()
        {
            return new List<string>(_sections.Keys).ToArray();
        }

        /// <summary>
        /// The keys of the component's section as they are written, or null when the configuration
        /// does not name it.
        /// </summary>
        public Array GetKeys(string guid)
        {
            return Section(guid) is Dictionary<string, string> section ? new List<string>(section.Keys).ToArray() : null;
        }

        /// <summary>
        /// The value of a key of the component's section, or an empty string when there is none.
        /// </summary>
        public string GetKeyValue(string guid, string key)
        {
            return Section(guid) is Dictionary<string, string> section && section.TryGetValue(key, out var value) ? value : string.Empty;
        }

        /// <summary>
        /// The full path of the component's file, or an empty string when the configuration does
        /// not name it.
        /// </summary>
        public string GetFullPathFromGuid(string guid)
        {
            if (!_sections.TryGetValue(guid.Trim('{', '}'), out var section) && !_sections.TryGetValue("{" + guid.Trim('{', '}') + "}", out section))
                return string.Empty;
            if (!section.TryGetValue("PATH", out var path) || string.IsNullOrEmpty(path))
                return string.Empty;
            return Path.IsPathRooted(path) ? path : Path.Combine(new FDSFileLocationsClass().getFileLocationsDirectory("ProgramDir"), path);
        }

        /// <summary>
        /// The component's section, whether its GUID is written with braces or without.
        /// </summary>
        private Dictionary<string, string> Section(string guid)
        {
            if (_sections.TryGetValue(guid.Trim('{', '}'), out var section) || _sections.TryGetValue("{" + guid.Trim('{', '}') + "}", out section))
                return section;
            return null;
        }
    }
}
