// Stand-in for the maker's identifier-resolution widget (a COM server). Identifiers are resolved
// against stubs/data/LorraNexAPI/entities.csv: one row per entity, its ticker, its name and other
// identifiers (';'-separated) that name it. Matching ignores case; a bare identifier with no
// exchange suffix also matches TICKER-<LOCAL_EXCHANGE> when SetArgs gave a local exchange.
// Formulas go to the FQL stand-in, and the user's access codes to the DataService stand-in's user
// administration (none while signed out).
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;

namespace BelreVo.Interop.LorraNexAPI
{
    public interface ILorraNexAPI
    {
        /// <summary>Arguments as KEY=VALUE strings (LOCAL_EXCHANGE, WIDGET_TEST_MODE).</summary>
        void SetArgs(string[] args);

        /// <summary>
        /// One result per input, in order, as a string[] in <paramref name="output"/>: the entity's
        /// ticker. An identifier that names no entity gives itself back when
        /// <paramref name="returnAllIds"/> is true, and an empty string when false.
        /// </summary>
        void FullConversion(string[] identifiers, bool returnAllIds, ref object output);

        /// <summary>
        /// A JSON array with one object per input, in order: {"ticker": ..., "name": ...}; an
        /// identifier that names no entity gives {"ticker": "", "name": ""}.
        /// </summary>
        void FullConversionJSON(string[] identifiers, ref string output, bool includeNames);

        void SetLocalExchange(string exchange);

        /// <summary>
        /// A JSON array with one object per identifier (a string[]), in order:
        /// {"basicIdInfo": {"output": ticker, "name": name, "isValid": "true"|"false"},
        /// "hasPortInfo": "false"}; an identifier that names no entity gives itself as output.
        /// </summary>
        void Resolve(object identifiers, out object result);

        /// <summary>The identifier widget's limits, as JSON: maxIds, numScrollbarIds, taDatasets.</summary>
        void GetClientParams(out object clientParams);

        void IsValid(string identifier, out bool isValid);

        /// <summary>
        /// The ticker of each identifier (a sequence of strings), the identifier itself when it
        /// names no entity; with stripIso, the country code after the ticker (-US) is left off.
        /// </summary>
        void SymbologyOnlyConversion(object identifiers, bool stripIso, out object converted);

        /// <summary>The identifiers of a portfolio file, one a line.</summary>
        void GetPortfolioIdents(string filename, bool fromLatestDate, out object identifiers);

        /// <summary>
        /// A command is an identifier or an array of them: the tickers of those that name an
        /// entity, or null when none does.
        /// </summary>
        void RunCommand(object input, out object result);

        /// <summary>
        /// The signed-in user's content access codes, separated by spaces, from the user
        /// administration of the DataService stand-in; fails while nobody is signed in.
        /// </summary>
        void GetCACCESS(out object caccess);

        /// <summary>The formula's values for the ticker, as strings, from the FQL stand-in.</summary>
        void EvaluateFqlFormula(string formula, string ticker, out object result);
    }

    /// <summary>
    /// The widget as 041's identifier store holds it.
    /// </summary>
    public interface LorraNexAPI : ILorraNexAPI
    {
    }

    public class LorraNexAPIClass : LorraNexAPI
    {
        private string _localExchange = string.Empty;

        public void SetArgs(string[] args)
        {
            foreach (var arg in args ?? new string[0])
            {
                int eq = arg.IndexOf('=');
                if (eq > 0 && arg.Substring(0, eq).Trim().Equals("LOCAL_EXCHANGE", StringComparison.OrdinalIgnoreCase))
                    _localExchange = arg.Substring(eq + 1).Trim();
            }
        }

        public void SetLocalExchange(string exchange)
        {
            _localExchange = exchange ?? string.Empty;
        }

        public void Resolve(object identifiers, out object result)
        {
            var entities = Entity.Load();
            var json = new StringBuilder("[");
            foreach (var id in (string[])identifiers)
            {
                var entity = Find(entities, id);
                if (json.Length > 1) json.Append(',');
                json.Append("{\"basicIdInfo\":{\"output\":").Append(Quote(entity?.Ticker ?? id))
                    .Append(",\"name\":").Append(Quote(entity?.Name ?? string.Empty))
                    .Append(",\"isValid\":").Append(Quote(entity != null ? "true" : "false"))
                    .Append("},\"hasPortInfo\":\"false\"}");
            }
            result = json.Append(']').ToString();
        }

        public void GetClientParams(out object clientParams)
        {
            clientParams = "{\"maxIds\":100,\"numScrollbarIds\":10,\"taDatasets\":[\"equity\"]}";
        }

        public void IsValid(string identifier, out bool isValid)
        {
            isValid = Find(Entity.Load(), identifier) != null;
        }

        public void SymbologyOnlyConversion(object identifiers, bool stripIso, out object converted)
        {
            var entities = Entity.Load();
            converted = ((System.Collections.IEnumerable)identifiers).Cast<string>().Select(id =>
            {
                var ticker = Find(entities, id)?.Ticker ?? id;
                var dash = ticker.LastIndexOf('-');
                return stripIso && dash > 0 && ticker.Length - dash == 3 ? ticker.Substring(0, dash) : ticker;
            }).ToArray();
        }

        public void GetPortfolioIdents(string filename, bool fromLatestDate, out object identifiers)
        {
            identifiers = File.ReadAllLines(filename).Select(line => line.Trim()).Where(line => line.Length > 0).ToArray();
        }

        public void RunCommand(object input, out object result)
        {
            var entities = Entity.Load();
            var ids = input is string single ? new[] { single } : ((System.Collections.IEnumerable)input).OfType<string>().ToArray();
            var tickers = ids.Select(id => Find(entities, id)?.Ticker).Where(t => t != null).ToArray();
            result = tickers.Length == 0 ? null : tickers;
        }

        public void GetCACCESS(out object caccess)
        {
            var executor = new BelreVo.Interop.DataService.ExecutorClass();
            var response = executor.Execute(executor.CreateRequest("ALVATECAdmin", string.Empty));
            if (!response.RequestSucceeded())
                throw new System.Runtime.InteropServices.COMException("No user information: " + response.StatusText, unchecked((int)0x80004005));
            var user = Newtonsoft.Json.Linq.JObject.Parse(response.DataAsString).Properties().First().Value;
            caccess = string.Join(" ", (user["CACCESS"] ?? new Newtonsoft.Json.Linq.JArray()).Select(code => (string)code));
        }

        public void EvaluateFqlFormula(string formula, string ticker, out object result)
        {
            var request = new BelreVo.Interop.FQLDLL.RequestListClass();
            request.Add(ticker, formula);
            var answer = new BelreVo.Interop.FQLDLL.Client().Fetch(request).get_Item(0);
            if (answer.Status == BelreVo.Interop.FQLDLL.ResultStatus.resultStatusFailed)
                throw new System.Runtime.InteropServices.COMException(answer.Message, unchecked((int)0x80004005));
            result = answer.Cast<BelreVo.Interop.FQLDLL.IRow>().SelectMany(row => Enumerable.Range(0, row.Count).Select(i => Convert.ToString(row[i]))).ToArray();
        }

        public void FullConversion(string[] identifiers, bool returnAllIds, ref object output)
        {
            var entities = Entity.Load();
            output = (identifiers ?? new string[0])
                .Select(id => Find(entities, id)?.Ticker ?? (returnAllIds ? id : string.Empty))
                .ToArray();
        }

        public void FullConversionJSON(string[] identifiers, ref string output, bool includeNames)
        {
            var entities = Entity.Load();
            var json = new StringBuilder("[");
            foreach (var id in identifiers ?? new string[0])
            {
                var entity = Find(entities, id);
                if (json.Length > 1) json.Append(',');
                json.Append("{\"ticker\":").Append(Quote(entity?.Ticker ?? string.Empty))
                    .Append(",\"name\":").Append(Quote(includeNames ? entity?.Name ?? string.Empty : string.Empty))
                    .Append('}');
            }
            output = json.Append(']').ToString();
        }

        private Entity Find(IList<Entity> entities, string identifier)
        {
            if (string.IsNullOrWhiteSpace(identifier)) return null;
            string id = identifier.Trim();
            var entity = entities.FirstOrDefault(e => e.Names(id));
            if (entity == null && id.IndexOf('-') < 0 && _localExchange.Length > 0)
                entity = entities.FirstOrDefault(e => e.Names(id + "-" + _localExchange));
            return entity;
        }

        private static string Quote(string text)
        {
            var sb = new StringBuilder("\"");
            foreach (char c in text)
            {
                if (c == '"' || c == '\\') sb.Append('\\').Append(c);
                else if (c < ' ') sb.AppendFormat("\\u{0:x4}", (int)c);
                else sb.Append(c);
            }
            return sb.Append('"').ToString();
        }

        private sealed class Entity
        {
            public string Ticker;
            public string Name;
            public string[] Aliases;

            public bool Names(string id) =>
                string.Equals(Ticker, id, StringComparison.OrdinalIgnoreCase) ||
                Aliases.Any(a => string.Equals(a, id, StringComparison.OrdinalIgnoreCase));

            public static IList<Entity> Load()
            {
                var path = Path.Combine(DataDirectory, "entities.csv");
                if (!File.Exists(path)) return new List<Entity>();
                return File.ReadAllLines(path).Skip(1)
                    .Where(line => line.Trim().Length > 0)
                    .Select(line => line.Split(','))
                    .Select(cells => new Entity
                    {
                        Ticker = cells[0].Trim(),
                        Name = cells.Length > 1 ? cells[1].Trim() : string.Empty,
                        Aliases = cells.Length > 2
                            ? cells[2].Split(new[] { ';' }, StringSplitOptions.RemoveEmptyEntries).Select(a => a.Trim()).ToArray()
                            : new string[0],
                    })
                    .ToList();
            }

            /// <summary>BELREVO_STUB_DATA names the data folder, else the first stubs/data above the running program.</summary>
            private static string DataDirectory
            {
                get
                {
                    var root = Environment.GetEnvironmentVariable("BELREVO_STUB_DATA");
                    if (string.IsNullOrEmpty(root))
                    {
                        for (var dir = new DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory); dir != null; dir = dir.Parent)
                        {
                            var candidate = Path.Combine(dir.FullName, "stubs", "data");
                            if (Directory.Exists(candidate))
                            {
                                root = candidate;
                                break;
                            }
                        }
                    }
                    return Path.Combine(root ?? string.Empty, "LorraNexAPI");
                }
            }
        }
    }
}
