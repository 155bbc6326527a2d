// Stand-in for the maker's template library service (oi-template-library-files): its templates and
// their list are files under stubs/data/DataService/oi-template-library-files/tl-no-redir; this
// class keeps each signed-in user's recently viewed templates, newest first, for the process.
using System;
using System.Collections.Generic;
using BelreVo.Interop.BelreVoUserInfo;

namespace BelreVo.Interop.DataService
{
    internal static class TemplateLibraryService
    {
        public const string ServiceName = "oi-template-library-files";

        private static readonly Dictionary<string, List<string>> RecentlyViewed = new Dictionary<string, List<string>>();

        /// <summary>
        /// Answers the recently viewed list (GET get-recently-viewed-templates-list: the file names as
        /// a JSON array) and its update (POST update-recently-viewed-templates-list with template_key:
        /// 204); false for every other request.
        /// </summary>
        public static bool TryAnswer(string serviceName, string path, HttpMethod_t method, IDictionary<string, string> parameters, out ExecutorClass.Response response)
        {
            response = null;
            if (serviceName != ServiceName)
                return false;

            List<string> list;
            lock (RecentlyViewed)
            {
                var user = StandInSignIn.UserName + "-" + StandInSignIn.Serial;
                if (!RecentlyViewed.TryGetValue(user, out list))
                    RecentlyViewed[user] = list = new List<string>();

                if (path == "get-recently-viewed-templates-list" && method == HttpMethod_t.kHttpMethodGet)
                {
                    response = new ExecutorClass.Response(200, "OK", Newtonsoft.Json.JsonConvert.SerializeObject(list));
                    return true;
                }

                if (path == "update-recently-viewed-templates-list" && method == HttpMethod_t.kHttpMethodPost)
                {
                    string key;
                    if (!parameters.TryGetValue("template_key", out key) || string.IsNullOrEmpty(key))
                    {
                        response = new ExecutorClass.Response(400, "Bad Request", "template_key is missing");
                        return true;
                    }
                    var name = key.Substring(key.LastIndexOf('/') + 1);
                    list.Remove(name);
                    list.Insert(0, name);
                    response = new ExecutorClass.Response(204, "No Content", string.Empty);
                    return true;
                }
            }
            return false;
        }
    }
}
