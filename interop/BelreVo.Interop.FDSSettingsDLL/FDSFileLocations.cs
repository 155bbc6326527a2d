// The program's file locations (FDSSettingsDLL), written from their callers. A location named in
// the registry (HKEY_CURRENT_USER\Software\BelreVo\FileLocations, a string value per name) wins;
// otherwise ProgramDir is the folder the program's assemblies are installed in, and the user's data
// lives under the local application data folder: BelreVo, with Cache and Logs beneath it.
using System;
using System.IO;
using System.Runtime.InteropServices;

namespace BelreVo.Interop.FDSSettingsDLL
{
    /// <summary>
    /// The file locations as their callers hold them.
    /// </summary>
    public interface FDSFileLocations
    {
        string getFileLocationsDirectory(string name);
        string getCacheDirectory();
        string getLogsDirectory();
    }

    [Guid("0D5B7E92-3C41-4A6F-B8D2-71F9E6A3C584")]
    [ClassInterface(ClassInterfaceType.None)]
    [ComVisible(true)]
    public class FDSFileLocationsClass : FDSFileLocations
    {
        private const string FileLocationsPath = "FileLocations";

        public string getFileLocationsDirectory(string name)
        {
            var settings = new FDSSettingsClass();
            try
            {
                settings.open(FileLocationsPath, (int)FDSSettingsConstants.FDS_RA, (int)FDSSettingsConstants.FDS_MP);
                if (Array.Exists((string[])settings.getValueNames(), n => string.Equals(n, name, StringComparison.OrdinalIgnoreCase)))
                {
                    settings.getStringValue(name, out var configured, (int)eExpandType.XPT_None);
                    return configured;
                }
            }
            finally
            {
                settings.close();
            }

            switch (name)
            {
                case "ProgramDir":
                    return Path.GetDirectoryName(typeof(FDSFileLocationsClass).Assembly.Location);
                case "BelreVoDir":
                    return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData, Environment.SpecialFolderOption.Create), "BelreVo");
                case "CacheDir":
                    return Path.Combine(getFileLocationsDirectory("BelreVoDir"), "Cache");
                case "LogsDir":
                    return Path.Combine(getFileLocationsDirectory("BelreVoDir"), "Logs");
                default:
                    return Path.Combine(getFileLocationsDirectory("BelreVoDir"), name);
            }
        }

        public string getCacheDirectory()
        {
            return getFileLocationsDirectory("CacheDir");
        }

        public string getLogsDirectory()
        {
            return getFileLocationsDirectory("LogsDir");
        }
    }
}
