/*
 * Holds one JSON response whose first top-level property maps item names to lists of strings.
 * Those lists are deserialized only on the first lookup. The constructor separately reads a user
 * and serial from the name of that first property by splitting it on '-'. Example:
 * {"abc-42":{...}} gives User "ABC" and Serial "42", upper-cased because the whole string is
 * upper-cased before matching.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;
using Newtonsoft.Json;

namespace BelreVo.Platform.DataServices
{
    /// <summary>
    /// Parsing is deferred until the first field lookup, so bad JSON surfaces as a
    /// AlvatecAdminException at that point rather than in the constructor.
    /// </summary>
    public sealed class RawAlvatecAdminData
    {
        private const string BadJsonError = "Json was in an unexpected format";

        private readonly Lazy<IDictionary<string, IEnumerable<String>>> lazyRawData;
        private readonly string user;
        private readonly string serial;

        internal RawAlvatecAdminData(string jsonResponse)
        {            
            // Only the first top-level value is kept; any later properties are dropped. An empty
            // object reaches First, which throws there rather than inside DeserializeJson's
            // wrapping try.
            lazyRawData = new Lazy<IDictionary<string, IEnumerable<String>>>(() => { return DeserializeJson(jsonResponse).Values.First(); });
                                                                               
            // The pattern only matches when the text begins with {" and no whitespace. Without a
            // match, User and Serial stay null, and a name with no '-' leaves Serial null.
            var match = new Regex("^{\"([^\"]+)\"").Match(jsonResponse.ToUpper());
            if (match.Success && match.Groups.Count >= 2)
            {
                string[] query = match.Groups[1].Value.Split('-');
                this.user = query[0];
                if (query.Length > 1)
                {
                    this.serial = query[1];
                }
            }
        }

        private IDictionary<string, IDictionary<string, IEnumerable<string>>> DeserializeJson(string json)
        {
            try
            {
                return JsonConvert.DeserializeObject<IDictionary<string, IDictionary<string, IEnumerable<string>>>>(json);
            }
            catch (Exception ex)
            {
                throw new AlvatecAdminException(BadJsonError, ex);
            }
        }

        /// <summary>
        /// Returns null rather than an empty list for a missing item, so every caller has to check
        /// for null.
        /// </summary>
        public IEnumerable<string> GetRawAlvatecAdminData(string itemName)
        {
            if (lazyRawData.Value.ContainsKey(itemName))
            {
                return lazyRawData.Value[itemName];
            }
            
            return null;
        }

        public bool Has(string field, string value)
        {
            var items = GetRawAlvatecAdminData(field);
            if(items == null)
            {
                return false;
            }

            return items.Contains(value);
        }

        internal string User { get { return user; } }
        internal string Serial { get { return serial; } }
    }
}
