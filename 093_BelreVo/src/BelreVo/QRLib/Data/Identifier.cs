/*
 * Represents an entity by id with an optional name and property bag, leaving a null name and
 * properties out of JSON. Callers use description for display, CompareIdOnly for ordering, IsEqual
 * for case-insensitive id matching and FdsCurrencyId to map an id to a currency code string.
 */
using Newtonsoft.Json;
using System;
using System.Collections.Generic;

namespace BelreVo.QRLib.Data
{
    class Identifier
    {
        public string id { get; set; }
        [JsonProperty(NullValueHandling = NullValueHandling.Ignore)]
        public string name { get; set; }
        [JsonIgnore]
        public string description { get { return name != null && name.Length > 0 ? name : id ?? ""; } }

        [JsonProperty(NullValueHandling = NullValueHandling.Ignore)]
        public IDictionary<string, object> properties;

        public class CompareIdOnly : IComparer<Identifier>
        {
            public int Compare(Identifier id1, Identifier id2)
            {
                // Null ids compare as empty strings, so they sort before any non-empty id.
                return ((id1.id ?? "").CompareTo(id2.id ?? ""));
            }
        }

        public bool IsEqual(Object obj)
        {
            if (obj == null) {
                return false;
            }
            return obj is Identifier && id.Equals((obj as Identifier).id, StringComparison.InvariantCultureIgnoreCase);
        }

        public static bool IsValid(Identifier identifier)
        {
            return identifier != null && identifier.id != null && identifier.id.Length > 0;
        }
        /// <summary>
        /// Ids starting with '¤' are handled apart: only "¤REPORT" maps to "ESTCUR" and any other
        /// gives an empty string; ordinary ids pass through, and a null identifier or id gives an
        /// empty string.
        /// </summary>
        public static string FdsCurrencyId(Identifier identifier)
        {
            if (identifier != null && identifier.id != null)
            {
                if (identifier.id[0] == '¤')
                {
                    if (identifier.id == "¤REPORT")
                    {
                        return "ESTCUR";
                    }
                    return "";
                }
                return identifier.id;
            }
            return "";
        }
    }
}
