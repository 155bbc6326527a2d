// Stand-in for the maker's user settings service (UserSettings): settings sections by layer path,
// first read from stubs/data/DataService/UserSettings/SECTION/PATH.json, then kept for the process.
// GET settings (section, path) answers the layer's settings as a JSON object; a compound path
// ("a;b;c") answers the layers merged, a later layer winning, with the newest Metadata/LastUpdate.
// PUT v2/sections/SECTION (path, removeMissingSettings) takes {"settings": {...}}: it replaces the
// layer, or adds to it when removeMissingSettings is not "true". Parameters may also come as the
// path's query ("settings?section=SECTION"). A GET without a path answers the signed-in user's
// layers: global, then client/SERIAL, then client/SERIAL/user/USER.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using BelreVo.Interop.BelreVoUserInfo;

namespace BelreVo.Interop.DataService
{
    internal static class UserSettingsService
    {
        public const string ServiceName = "UserSettings";

        private const string LastUpdate = "Metadata/LastUpdate";

        private static readonly Dictionary<string, Dictionary<string, string>> Layers = new Dictionary<string, Dictionary<string, string>>();

        public static ExecutorClass.Response Answer(string dataDirectory, string path, HttpMethod_t method, IDictionary<string, string> parameters, byte[] data)
        {
            string section, layerPath, remove;
            int query = path.IndexOf('?');
            if (query >= 0)
            {
                parameters = new Dictionary<string, string>(parameters);
                foreach (var pair in path.Substring(query + 1).Split(new[] { '&' }, StringSplitOptions.RemoveEmptyEntries))
                {
                    int at = pair.IndexOf('=');
                    parameters[at < 0 ? pair : pair.Substring(0, at)] = at < 0 ? string.Empty : Uri.UnescapeDataString(pair.Substring(at + 1));
                }
                path = path.Substring(0, query);
            }
            parameters.TryGetValue("path", out layerPath);
            if (string.IsNullOrEmpty(layerPath) && method == HttpMethod_t.HttpMethod_GET)
            {
                var client = "client/" + StandInSignIn.Serial;
                layerPath = "global;" + client + ";" + client + "/user/" + StandInSignIn.UserName;
            }
            lock (Layers)
            {
                if (path == "settings" && method == HttpMethod_t.HttpMethod_GET && parameters.TryGetValue("section", out section))
                {
                    var merged = new Dictionary<string, string>();
                    var timestamps = new List<string>();
                    foreach (var layer in (layerPath ?? string.Empty).Split(new[] { ';' }, StringSplitOptions.RemoveEmptyEntries))
                    {
                        foreach (var pair in Layer(dataDirectory, section, layer))
                            merged[pair.Key] = pair.Value;
                        string timestamp;
                        if (Layer(dataDirectory, section, layer).TryGetValue(LastUpdate, out timestamp))
                            timestamps.Add(timestamp);
                    }
                    if (timestamps.Count > 0)
                        merged[LastUpdate] = timestamps.OrderBy(t => DateTime.Parse(t, CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind)).Last();
                    return new ExecutorClass.Response(200, "OK", JsonConvert.SerializeObject(merged));
                }
                if (path.StartsWith("v2/sections/") && method == HttpMethod_t.HttpMethod_PUT && !string.IsNullOrEmpty(layerPath) && !layerPath.Contains(";"))
                {
                    var settings = JObject.Parse(System.Text.Encoding.UTF8.GetString(data ?? new byte[0]))["settings"] as JObject;
                    if (settings == null)
                        return new ExecutorClass.Response(400, "Bad Request", "settings are missing");
                    var layer = Layer(dataDirectory, path.Substring("v2/sections/".Length), layerPath);
                    if (parameters.TryGetValue("removeMissingSettings", out remove) && remove == "true")
                        layer.Clear();
                    foreach (var setting in settings.Properties())
                        layer[setting.Name] = (string)setting.Value;
                    return new ExecutorClass.Response(200, "OK", "{}");
                }
            }
            return new ExecutorClass.Response(400, "Bad Request", "Unknown UserSettings request");
        }

        private static Dictionary<string, string> Layer(string dataDirectory, string section, string layerPath)
        {
            Dictionary<string, string> layer;
            var key = section + "/" + layerPath;
            if (!Layers.TryGetValue(key, out layer))
            {
                var file = Path.Combine(dataDirectory, ServiceName, section, layerPath + ".json");
                layer = File.Exists(file) ? JsonConvert.DeserializeObject<Dictionary<string, string>>(File.ReadAllText(file)) : new Dictionary<string, string>();
                Layers[key] = layer;
            }
            return layer;
        }
    }
}
