// Stand-in for the maker's formula service of the sidebar (FuelSecure), reached through the data
// service: a request names the call (parameter service_id) and its JSON input (parameter input, or
// the request's body); the answer is the call's envelope {Status, StatusCode, StatusMessage, Result},
// Result being the call's own JSON. The formula library is FuelSecure/formulas.json (the codes of the
// formula stand-in, stubs/data/fql); the service information (routing of the calls) is
// FuelSecure/service_information.json with the signed-in user; the quick reports' HTML states are
// FuelSecure/html_info.json; the audit of an output (detail_tab_master) is computed by
// FormulaAudit; a code's validity (validate_fql_codes) and a formula's name and arguments
// (parse_formula) come from the library; the identifier calls (validate_identifier, get_company_info, get_security_info,
// named_entity_recognition) by IdentifierService; any other call answers the file
// FuelSecure/<service_id>.json where there is one, and is unimplemented otherwise.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using BelreVo.Interop.BelreVoUserInfo;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace BelreVo.Interop.DataService
{
    internal static class FuelService
    {
        public const string ServiceName = "FuelSecure";

        /// <summary>
        /// False for every service but FuelSecure.
        /// </summary>
        public static bool TryAnswer(string folder, string serviceName, IDictionary<string, string> parameters, byte[] data, out string answer)
        {
            answer = null;
            if (serviceName != ServiceName)
                return false;

            string serviceId, input;
            parameters.TryGetValue("service_id", out serviceId);
            if (!parameters.TryGetValue("input", out input))
                input = data == null ? "{}" : Encoding.UTF8.GetString(data);

            JObject args;
            try
            {
                args = JObject.Parse(input);
            }
            catch (JsonException e)
            {
                answer = Envelope("Error", 400, "Unreadable input: " + e.Message, "");
                return true;
            }

            switch (serviceId)
            {
                case "initialize_service":
                    answer = Envelope("Ok", 0, "", "");
                    break;
                case "get_service_information":
                    var info = JObject.Parse(File.ReadAllText(Path.Combine(folder, "service_information.json")));
                    info["Username"] = StandInSignIn.UserName;
                    info["SerialNumber"] = StandInSignIn.Serial;
                    answer = Envelope("Ok", 0, "", info.ToString(Formatting.None));
                    break;
                case "get_formula":
                    var formula = Formulas(folder).FirstOrDefault(f => Named(f, (string)args["Name"]));
                    answer = formula == null
                        ? Envelope("Error", 404, "Unknown formula: " + args["Name"], "")
                        : Envelope("Ok", 0, "", formula.ToString(Formatting.None));
                    break;
                case "get_formula_list":
                    answer = Envelope("Ok", 0, "", FormulaList(Formulas(folder), args).ToString(Formatting.None));
                    break;
                case "get_html_info":
                    // The quick reports' HTML states (html_info.json) of the report keywords asked for.
                    var states = JObject.Parse(File.ReadAllText(Path.Combine(folder, "html_info.json")));
                    var asked = new JObject();
                    foreach (var keyword in (args["ReportKeywords"] as JArray ?? new JArray()).Select(k => (string)k))
                        if (states[keyword] != null)
                            asked[keyword] = states[keyword];
                    answer = Envelope("Ok", 0, "", asked.ToString(Formatting.None));
                    break;
                case "validate_fql_codes":
                    // A code is valid when the library names it; the definitions come along.
                    var library = Formulas(folder);
                    var validated = new JObject { { "Results", new JArray() }, { "Formulas", new JObject() } };
                    foreach (var code in Strings(args["FqlCodes"]))
                    {
                        var known = library.FirstOrDefault(f => Named(f, code));
                        ((JArray)validated["Results"]).Add(known != null);
                        if (known != null)
                            validated["Formulas"][code] = known;
                    }
                    answer = Envelope("Ok", 0, "", validated.ToString(Formatting.None));
                    break;
                case "parse_formula":
                    answer = Envelope("Ok", 0, "", Parse(Formulas(folder), (string)args["Formula"] ?? "").ToString(Formatting.None));
                    break;
                case "detail_tab_master":
                    answer = Envelope("Ok", 0, "", FormulaAudit.Detail(Formulas(folder), args).ToString(Formatting.None));
                    break;
                default:
                    var identifiers = IdentifierService.Answer(serviceId, args);
                    var file = Path.Combine(folder, (serviceId ?? "") + ".json");
                    answer = identifiers != null ? Envelope("Ok", 0, "", identifiers.ToString(Formatting.None))
                        : File.Exists(file)
                        ? Envelope("Ok", 0, "", File.ReadAllText(file))
                        : Envelope("Unimplemented", 501, "The service does not implement " + serviceId, "");
                    break;
            }
            return true;
        }

        private static string Envelope(string status, int statusCode, string statusMessage, string result)
        {
            return new JObject
            {
                { "Status", status },
                { "StatusCode", statusCode },
                { "StatusMessage", statusMessage },
                { "Result", result },
            }.ToString(Formatting.None);
        }

        private static List<JObject> Formulas(string folder)
        {
            return JArray.Parse(File.ReadAllText(Path.Combine(folder, "formulas.json"))).Cast<JObject>().ToList();
        }

        /// <summary>
        /// A formula answers to its name and its alternate names, in any case.
        /// </summary>
        internal static bool Named(JObject formula, string name)
        {
            return name != null && new[] { (string)formula["Name"] }
                .Concat((formula["AlternateNames"] as JArray ?? new JArray()).Select(n => (string)n))
                .Any(n => string.Equals(n, name, StringComparison.OrdinalIgnoreCase));
        }

        /// <summary>
        /// A formula NAME(arguments) of the library: its name and its arguments, split at the
        /// commas outside quotes and parentheses, as written; anything else says why it is invalid.
        /// </summary>
        private static JObject Parse(List<JObject> formulas, string text)
        {
            text = text.Trim();
            var open = text.IndexOf('(');
            var name = open < 0 ? text : text.Substring(0, open).Trim();
            var formula = formulas.FirstOrDefault(f => Named(f, name));
            if (formula == null || (open >= 0 && !text.EndsWith(")")))
                return new JObject { { "WhyInvalid", formula == null ? "Unknown formula: " + name : "Unbalanced parentheses: " + text } };

            var parameters = new JArray();
            if (open >= 0 && text.Length - open > 2)
            {
                int depth = 0, start = open + 1;
                var quoted = false;
                for (int i = start; i < text.Length; i++)
                {
                    var c = text[i];
                    quoted ^= c == '"' || c == '\'';
                    if (quoted)
                        continue;
                    if (c == '(')
                        depth++;
                    else if ((c == ',' && depth == 0) || (c == ')' && depth-- == 0))
                    {
                        var value = text.Substring(start, i - start).Trim();
                        parameters.Add(new JObject { { "OriginalValue", value }, { "ProcessedValue", value } });
                        start = i + 1;
                    }
                }
            }
            return new JObject { { "WhyInvalid", "" }, { "FormName", (string)formula["Name"] }, { "ParameterList", parameters }, { "CommandList", new JArray() } };
        }

        private static IEnumerable<string> Strings(JToken list)
        {
            return (list as JArray ?? new JArray()).Select(s => (string)s);
        }

        /// <summary>
        /// CommaDelimitedFormulas: the named formulas, in the order named; CustomListing: the custom
        /// formulas; else (SearchTerm) the formulas whose name or description holds the search string.
        /// Then the filters (recommended, favorites, the libraries a formula's sources must meet and
        /// those they must not), and the page from Start, Limit long.
        /// </summary>
        private static JObject FormulaList(List<JObject> formulas, JObject args)
        {
            var search = (string)args["SearchString"] ?? "";
            IEnumerable<JObject> found;
            switch ((string)args["SearchMode"])
            {
                case "CommaDelimitedFormulas":
                    found = search.Split(',').Select(n => formulas.FirstOrDefault(f => Named(f, n.Trim()))).Where(f => f != null);
                    break;
                case "CustomListing":
                    found = formulas.Where(f => (bool?)f["IsCustom"] == true);
                    break;
                default:
                    found = formulas.Where(f => ((string)f["Name"]).IndexOf(search, StringComparison.OrdinalIgnoreCase) >= 0
                                                || ((string)f["Description"] ?? "").IndexOf(search, StringComparison.OrdinalIgnoreCase) >= 0);
                    break;
            }

            foreach (var flag in new[] { "BelrevoRecommended", "PersonalFavorite", "ClientFavorite" })
            {
                var name = flag;
                if ((bool?)args[name] == true)
                    found = found.Where(f => (bool?)f[name] == true);
            }
            var libraries = Strings(args["Libraries"]).ToList();
            if (libraries.Count > 0)
                found = found.Where(f => Strings(f["Sources"]).Intersect(libraries).Any());
            var excluded = Strings(args["ExcludeLibraries"]).ToList();
            if (excluded.Count > 0)
                found = found.Where(f => !Strings(f["Sources"]).Intersect(excluded).Any());

            var all = found.ToList();
            var start = (int?)args["Start"] ?? 0;
            var limit = (int?)args["Limit"] ?? all.Count;
            return new JObject
            {
                { "Formulas", new JArray(all.Skip(start).Take(limit)) },
                { "Complete", start + limit >= all.Count },
            };
        }
    }
}
