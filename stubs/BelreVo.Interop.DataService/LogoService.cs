// Stand-in for the maker's logo service (logos): companies and their logos are listed in
// stubs/data/DataService/logos/logos.json (Id, Name, Logo: the image's path, Website). It holds no images.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Newtonsoft.Json.Linq;

namespace BelreVo.Interop.DataService
{
    internal static class LogoService
    {
        public const string ServiceName = "logos";

        /// <summary>
        /// Answers a search (/v2/search, query and resultLimit: the companies whose name or website holds
        /// the query, whatever its case, as a JSON array) and a logo's image (204: there are none); false
        /// for every other service.
        /// </summary>
        public static bool TryAnswer(string dataDirectory, string serviceName, string path, IDictionary<string, string> parameters, out ExecutorClass.Response response)
        {
            response = null;
            if (serviceName != ServiceName)
                return false;

            if (path == "/v2/search")
            {
                string query;
                if (!parameters.TryGetValue("query", out query) || string.IsNullOrWhiteSpace(query))
                {
                    response = new ExecutorClass.Response(400, "Bad Request", "query is missing");
                    return true;
                }
                string limitText;
                int limit = parameters.TryGetValue("resultLimit", out limitText) && int.TryParse(limitText, out limit) ? limit : 10;
                var logos = JArray.Parse(File.ReadAllText(Path.Combine(dataDirectory, ServiceName, "logos.json")));
                var found = logos.Where(logo => Holds(logo, "Name", query) || Holds(logo, "Website", query)).Take(limit);
                response = new ExecutorClass.Response(200, "OK", new JArray(found).ToString(Newtonsoft.Json.Formatting.None));
                return true;
            }

            if (path.StartsWith("/v2/logos/", StringComparison.Ordinal))
            {
                response = new ExecutorClass.Response(204, "No Content", string.Empty);
                return true;
            }

            response = new ExecutorClass.Response(404, "Not Found", string.Empty);
            return true;
        }

        private static bool Holds(JToken logo, string field, string query)
        {
            return ((string)logo[field] ?? string.Empty).IndexOf(query, StringComparison.OrdinalIgnoreCase) >= 0;
        }
    }
}
