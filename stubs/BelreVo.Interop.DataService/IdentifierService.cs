// Stand-in for the formula service's identifier calls (FuelSecure): the entities are those of the
// identifier-resolution widget's stand-in, stubs/data/LorraNexAPI/entities.csv (ticker, name,
// ';'-separated aliases); an identifier names an entity by its ticker or an alias, in any case.
// An entity's type is its identifier type as the formula stand-in gives it (MQ_SB_IDV_TYPE, from
// stubs/data/fql/identifiers.csv), lower case as the sidebar's categories; none: unknown.
// validate_identifier answers the type of the symbol ({Type}, empty for no entity);
// get_company_info the entity's ticker, name and category; get_security_info the entities that
// the symbols name (a result each, in order); named_entity_recognition, for each noun, the
// entities whose name, ticker or alias it is, or whose name begins with it as whole words.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using BelreVo.Interop.FQLDLL;
using Newtonsoft.Json.Linq;

namespace BelreVo.Interop.DataService
{
    internal static class IdentifierService
    {
        private const string Unknown = "unknown";

        private class Entity
        {
            public string Ticker;
            public string Name;
            public string[] Aliases;

            public bool IsNamedBy(string identifier)
            {
                return new[] { Ticker }.Concat(Aliases).Any(id => string.Equals(id, identifier?.Trim(), StringComparison.OrdinalIgnoreCase));
            }
        }

        /// <summary>Null for a call that is none of the identifier calls.</summary>
        public static JObject Answer(string serviceId, JObject args)
        {
            switch (serviceId)
            {
                case "validate_identifier":
                    var named = Entities().FirstOrDefault(e => e.IsNamedBy((string)args["Symbol"]));
                    var type = named == null ? Unknown : Type(named);
                    return new JObject { { "Type", type == Unknown ? "" : type } };
                case "get_company_info":
                    var company = Entities().FirstOrDefault(e => e.IsNamedBy((string)args["Symbol"]));
                    return company == null
                        ? new JObject { { "Symbol", args["Symbol"] }, { "Name", "" }, { "InfoTypeaheadCategory", Unknown } }
                        : new JObject { { "Symbol", company.Ticker }, { "Name", company.Name }, { "InfoTypeaheadCategory", Type(company) } };
                case "get_security_info":
                    var entities = Entities();
                    var results = new JArray();
                    foreach (var symbol in Strings(args["Symbols"]))
                    {
                        var security = entities.FirstOrDefault(e => e.IsNamedBy(symbol));
                        if (security != null)
                            results.Add(new JObject { { "UniqueID", security.Ticker }, { "Symbol", symbol }, { "Ticker", security.Ticker }, { "Name", security.Name }, { "EquityID", security.Ticker } });
                    }
                    return new JObject { { "Results", results } };
                case "named_entity_recognition":
                    return Recognize(Entities(), Strings(args["Symbols"]));
                default:
                    return null;
            }
        }

        private static JObject Recognize(List<Entity> entities, IEnumerable<string> nouns)
        {
            var types = new HashSet<string>();
            var results = new JArray();
            foreach (var noun in nouns)
            {
                var matches = new JArray();
                foreach (var entity in entities.Where(e => e.IsNamedBy(noun) || string.Equals(e.Name, noun, StringComparison.OrdinalIgnoreCase)
                                                            || e.Name.StartsWith(noun + " ", StringComparison.OrdinalIgnoreCase)))
                {
                    var type = Type(entity);
                    types.Add(type);
                    matches.Add(new JObject { { "UniqueID", entity.Ticker }, { "Name", entity.Name }, { "Type", type }, { "ExtraFields", new JArray(entity.Ticker) } });
                }
                results.Add(new JObject { { "Symbol", noun }, { "Matches", matches } });
            }
            return new JObject
            {
                { "ReturnTypes", new JArray(types.Select(t => new JObject { { "Name", t }, { "ExtraFieldNames", new JArray("Ticker") } })) },
                { "Results", results },
            };
        }

        /// <summary>The entity's identifier type (MQ_SB_IDV_TYPE) in lower case; unknown where the formula stand-in has none.</summary>
        private static string Type(Entity entity)
        {
            var request = new RequestListClass();
            request.Add(entity.Ticker, "MQ_SB_IDV_TYPE()");
            var result = new Client().Fetch(request).get_Item(0);
            return result.Status == ResultStatus.resultStatusGood && result.Count > 0
                ? Convert.ToString(result[0][0]).ToLowerInvariant()
                : Unknown;
        }

        private static IEnumerable<string> Strings(JToken list)
        {
            return (list as JArray ?? new JArray()).Select(s => (string)s);
        }

        private static List<Entity> Entities()
        {
            var file = Path.Combine(Path.GetDirectoryName(ExecutorClass.DataDirectory), "LorraNexAPI", "entities.csv");
            return File.ReadAllLines(file).Skip(1).Where(l => l.Trim().Length > 0).Select(l => l.Split(',')).Select(cells => new Entity
            {
                Ticker = cells[0].Trim(),
                Name = cells[1].Trim(),
                Aliases = cells.Length > 2 ? cells[2].Split(new[] { ';' }, StringSplitOptions.RemoveEmptyEntries).Select(a => a.Trim()).ToArray() : new string[0],
            }).ToList();
        }
    }
}
