// Stand-in for the maker's update servers, which this program cannot reach: an HTTP server on this
// machine (http://localhost:PORT/) that works from the folder stubs/data/UpdateServer.
// RetirementCheck.aspx answers the update dialog's retirement check (016) from retirement.json: the
// package version (Overlay) below RetiredBelow is retired, unless the user is one of AllowedUsers;
// an OS version below MinimumOsVersion is retired; a serial of DeniedSerials is denied its location.
// Any other path is a file of the folder (the updater's latest.json and the files it offers).
// Started by hand: mono out/UpdateServer.exe [port]; the program's settings point at its address.
using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using Newtonsoft.Json.Linq;

namespace UpdateServer
{
    public class UpdateServer : LocalHttpServer.LocalHttpServer
    {
        private readonly string _folder;

        private UpdateServer(string folder, int port) : base(port)
        {
            _folder = folder;
        }

        /// <summary>
        /// Starts a server on the port (0: a free one) for the folder (null: stubs/data/UpdateServer).
        /// </summary>
        public static UpdateServer Start(int port = 0, string folder = null)
        {
            return new UpdateServer(folder ?? DataFolder("UpdateServer"), port);
        }

        public static void Main(string[] args)
        {
            using (var server = Start(args.Length > 0 ? int.Parse(args[0]) : 0))
            {
                Console.WriteLine("Update server on " + server.Url + " (Enter stops it)");
                Console.ReadLine();
            }
        }

        protected override void Answer(HttpListenerContext context)
        {
            var path = Uri.UnescapeDataString(context.Request.Url.AbsolutePath.TrimStart('/'));
            if (string.Equals(path, "RetirementCheck.aspx", StringComparison.OrdinalIgnoreCase))
            {
                Reply(context.Response, 200, Encoding.UTF8.GetBytes(RetirementCheck(context.Request.QueryString).ToString()));
                return;
            }
            var file = Path.GetFullPath(Path.Combine(_folder, path));
            if (!file.StartsWith(Path.GetFullPath(_folder), StringComparison.Ordinal) || !File.Exists(file))
            {
                Reply(context.Response, 404, new byte[0]);
                return;
            }
            Reply(context.Response, 200, File.ReadAllBytes(file));
        }

        private JObject RetirementCheck(System.Collections.Specialized.NameValueCollection query)
        {
            var rules = JObject.Parse(File.ReadAllText(Path.Combine(_folder, "retirement.json")));
            var allowed = rules["AllowedUsers"].Values<string>().Any(u => string.Equals(u, query["Username"], StringComparison.OrdinalIgnoreCase));
            var denied = rules["DeniedSerials"].Values<string>().Contains(query["Serial"]);
            return new JObject
            {
                { "Status", IsBelow(query["Overlay"], (string)rules["RetiredBelow"]) ? "retired" : "not_retired" },
                { "Allow", allowed },
                { "Location", denied ? "denied" : "allowed" },
                { "Message", rules["Message"] },
                { "OsVersion", IsBelow(query["OSVersion"], (string)rules["MinimumOsVersion"]) ? "retired" : "not_retired" },
            };
        }

        private static bool IsBelow(string version, string limit)
        {
            Version current, bound;
            return Version.TryParse(version, out current) && Version.TryParse(limit, out bound) && current < bound;
        }
    }
}
