// Stand-in for the maker's Vault service (the user's document store behind the data service): each
// signed-in user's files, urls, their metadata and the tags are kept for the process. Paths as the
// Vault client sends them: files/NAME and urls/NAME (GET the content, POST files or urls adds one
// named by its X-Vault-Title, PUT changes one), metadata/NAME[,NAME] or metadata/* (GET: a JSON list,
// an empty entry for a name not stored), tags/* or tags/GUID[,GUID] (GET) and tags (POST: adds the
// tags of the JSON list, answers their guids); a PUT on NAME sets the metadata in its JSON body.
using System;
using System.Collections.Generic;
using System.Linq;
using BelreVo.Interop.BelreVoUserInfo;
using Newtonsoft.Json.Linq;

namespace BelreVo.Interop.DataService
{
    internal static class VaultService
    {
        public const string ServiceName = "Vault";

        private class VaultObject
        {
            public string Resource;
            public byte[] Content;
            public string ContentType;
            public string Title;
            public string Summary;
            public int Timestamp;
            public int Created;
            public int Modified;
            public List<string> Tags = new List<string>();
            public JObject Custom = new JObject();
        }

        private class UserVault
        {
            public readonly Dictionary<string, VaultObject> Objects = new Dictionary<string, VaultObject>();
            public readonly List<JObject> Tags = new List<JObject>();
        }

        private static readonly Dictionary<string, UserVault> Vaults = new Dictionary<string, UserVault>();

        public static ExecutorClass.Response Answer(string path, HttpMethod_t method, IDictionary<string, string> parameters, IDictionary<string, string> headers, byte[] data)
        {
            var route = (path ?? string.Empty).TrimStart('/');
            var slash = route.IndexOf('/');
            var kind = slash < 0 ? route : route.Substring(0, slash);
            var name = slash < 0 ? string.Empty : Uri.UnescapeDataString(route.Substring(slash + 1));
            lock (Vaults)
            {
                UserVault vault;
                var user = StandInSignIn.UserName + "-" + StandInSignIn.Serial;
                if (!Vaults.TryGetValue(user, out vault))
                    Vaults[user] = vault = new UserVault();

                if (method == HttpMethod_t.PUT && parameters.ContainsKey("Resource"))
                    return SetMetadata(vault, route, data);
                if ((kind == "files" || kind == "urls") && method == HttpMethod_t.GET && name.Length > 0)
                    return Get(vault, kind + "/" + name);
                if ((kind == "files" || kind == "urls") && method == HttpMethod_t.POST && name.Length == 0)
                    return Store(vault, kind, null, parameters, headers, data, Flag(parameters, "OverwriteIfExists"), true);
                if ((kind == "files" || kind == "urls") && method == HttpMethod_t.PUT && name.Length > 0)
                    return Store(vault, kind, name, parameters, headers, data, true, Flag(parameters, "CreateIfNotExists"));
                if (kind == "metadata" && method == HttpMethod_t.GET)
                    return Json(200, new JArray(Select(vault, name).Select(o => o == null ? new JObject() : Metadata(o))));
                if (kind == "tags" && method == HttpMethod_t.GET)
                    return Json(200, new JArray(vault.Tags.Where(t => name == "*" || name.Split(',').Contains((string)t["Guid"]))));
                if (kind == "tags" && method == HttpMethod_t.POST && name.Length == 0)
                    return AddTags(vault, data);
            }
            return new ExecutorClass.Response(400, "Bad Request", "Unknown Vault request");
        }

        private static ExecutorClass.Response Get(UserVault vault, string resource)
        {
            VaultObject stored;
            if (!vault.Objects.TryGetValue(resource, out stored))
                return new ExecutorClass.Response(404, "Not Found", string.Empty);
            var response = new ExecutorClass.Response(200, "OK", stored.Content);
            response.Headers["Content-Type"] = stored.ContentType;
            response.Headers["Content-Length"] = stored.Content.Length.ToString();
            return response;
        }

        private static ExecutorClass.Response Store(UserVault vault, string kind, string name, IDictionary<string, string> parameters, IDictionary<string, string> headers, byte[] data, bool overwrite, bool create)
        {
            string title;
            headers.TryGetValue("X-Vault-Title", out title);
            if (name == null)
                name = string.IsNullOrEmpty(title) ? Guid.NewGuid().ToString() : title;
            var resource = kind + "/" + name;
            VaultObject stored;
            var exists = vault.Objects.TryGetValue(resource, out stored);
            if (exists && !overwrite)
                return new ExecutorClass.Response(409, "FileExists", string.Empty);
            if (!exists && !create)
                return new ExecutorClass.Response(404, "NotFound", string.Empty);
            var now = (int)DateTime.UtcNow.Subtract(new DateTime(1970, 1, 1)).TotalSeconds;
            if (!exists)
                vault.Objects[resource] = stored = new VaultObject { Resource = resource, Created = now };
            string value;
            stored.Content = data ?? new byte[0];
            stored.ContentType = headers.TryGetValue("Content-Type", out value) && !string.IsNullOrEmpty(value) ? value : kind == "urls" ? "text/uri-list" : "application/octet-stream";
            stored.Title = title ?? string.Empty;
            stored.Summary = headers.TryGetValue("X-Vault-Summary", out value) ? value : string.Empty;
            stored.Timestamp = parameters.TryGetValue("Timestamp", out value) ? int.Parse(value) : now;
            stored.Modified = now;
            stored.Tags = parameters.TryGetValue("Tags", out value) ? value.Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries).ToList() : new List<string>();
            return new ExecutorClass.Response(exists ? 200 : 201, exists ? "OK" : "Created", resource);
        }

        private static ExecutorClass.Response SetMetadata(UserVault vault, string resource, byte[] data)
        {
            VaultObject stored;
            if (!vault.Objects.TryGetValue(resource, out stored))
                return new ExecutorClass.Response(404, "NotFound", string.Empty);
            var args = JObject.Parse(System.Text.Encoding.UTF8.GetString(data ?? new byte[0]));
            stored.Title = (string)args["Title"] ?? stored.Title;
            stored.Summary = (string)args["Summary"] ?? stored.Summary;
            stored.Timestamp = (int?)args["Timestamp"] ?? stored.Timestamp;
            if (args["Tags"] is JArray tags)
                stored.Tags = tags.Select(t => (string)t).ToList();
            if (args["Custom"] is JArray custom)
                stored.Custom = new JObject(custom.Select(pair => new JProperty((string)pair["Key"], (string)pair["Value"])));
            stored.Modified = (int)DateTime.UtcNow.Subtract(new DateTime(1970, 1, 1)).TotalSeconds;
            return new ExecutorClass.Response(200, "OK", resource);
        }

        private static ExecutorClass.Response AddTags(UserVault vault, byte[] data)
        {
            var guids = new JArray();
            foreach (JObject tag in JArray.Parse(System.Text.Encoding.UTF8.GetString(data ?? new byte[0])))
            {
                var guid = Guid.NewGuid().ToString();
                vault.Tags.Add(new JObject { { "Guid", guid }, { "Name", tag["Name"] }, { "Color", tag["Color"] } });
                guids.Add(guid);
            }
            return Json(200, guids);
        }

        private static IEnumerable<VaultObject> Select(UserVault vault, string names)
        {
            if (names == "*")
                return vault.Objects.Values.ToList();
            return names.Split(',').Select(n =>
            {
                VaultObject stored;
                return vault.Objects.TryGetValue(n, out stored) || vault.Objects.TryGetValue("files/" + n, out stored) || vault.Objects.TryGetValue("urls/" + n, out stored) ? stored : null;
            }).ToList();
        }

        private static JObject Metadata(VaultObject stored)
        {
            return new JObject
            {
                { "Resource", stored.Resource }, { "Timestamp", stored.Timestamp }, { "Created", stored.Created },
                { "Modified", stored.Modified }, { "Title", stored.Title }, { "Summary", stored.Summary },
                { "Tags", new JArray(stored.Tags) },
                { "Custom", new JArray(stored.Custom.Properties().Select(p => new JObject { { "Key", p.Name }, { "Value", p.Value } })) },
                { "Content-Type", stored.ContentType }, { "Content-Length", stored.Content.Length },
            };
        }

        private static bool Flag(IDictionary<string, string> parameters, string name)
        {
            string value;
            return parameters.TryGetValue(name, out value) && value == "1";
        }

        private static ExecutorClass.Response Json(int status, JToken body)
        {
            return new ExecutorClass.Response(status, "OK", body.ToString(Newtonsoft.Json.Formatting.None));
        }
    }
}
