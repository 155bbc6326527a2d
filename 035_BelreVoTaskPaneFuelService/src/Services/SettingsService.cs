/*
 * Loads and saves string key-value settings through the load_settings and save_settings service
 * calls.
 */
using Newtonsoft.Json;
using System;
using System.Collections.Generic;

namespace BelreVo.TaskPane.FuelService.Services
{
    public class LoadSettingsServiceArgs : ServiceArgsBase
    {
        public List<string> Keys { get; set; }

        public bool All { get; set; }

        public LoadSettingsServiceArgs(List<string> keys) : base(1)
        {
            Keys = keys;
            // All starts false. It can be changed only by setting the property after construction.
            All = false;
        }
    }

    public class SettingsResults
    {
        public Dictionary<string, string> Settings { get; set; }
    }

    static class LoadSettingsService
    {
        internal static Dictionary<string, string> LoadSettings(LoadSettingsServiceArgs args)
        {
            try
            {
                // Null is returned when the call throws, when the reply deserializes to null, or
                // when its Settings is null, so callers must handle null.
                SettingsResults results = JsonConvert.DeserializeObject<SettingsResults>(ServiceManager.ServiceRequest("load_settings", args));
                if (results != null)
                    return results.Settings;
            }
            catch (Exception e)
            {
                ServiceManager.LogException(e);
            }
            return null;
        }
    }

    public class SaveSettingsServiceArgs : ServiceArgsBase
    {
        public Dictionary<string, string> Settings { get; set; }

        public SaveSettingsServiceArgs(Dictionary<string, string> settings) : base(1)
        {
            Settings = settings;
        }
    }

    static class SaveSettingsService
    {
        internal static void SaveSettings(SaveSettingsServiceArgs args)
        {
            try
            {
                // The reply is ignored, and exceptions are logged and swallowed, so a failed save
                // is not reported to the caller.
                ServiceManager.ServiceRequest("save_settings", args);
            }
            catch (Exception e)
            {
                ServiceManager.LogException(e);
            }
        }
    }
}
