/*
 * Declares plain value types that mirror the JSON shape of an identifier record. An IdInfo bundles
 * the basic details with optional port details, and the port details in turn hold a list of basic
 * records. Because these are structs, assigning one copies its fields, and a nested PortInfo is
 * never null.
 */
using Newtonsoft.Json;
using System.Collections.Generic;

namespace SyneTia.ApiStructs
{
    [JsonObject]
    internal struct IdInfo
    {
        [JsonProperty("basicIdInfo", NullValueHandling = NullValueHandling.Ignore)]
        public BasicIdInfo m_basicIdInfo;

        /// <summary>
        /// Because m_portInfo is a struct and always exists with default fields, this flag is the
        /// only way to tell whether port details were actually supplied.
        /// </summary>
        [JsonProperty("hasPortInfo", NullValueHandling = NullValueHandling.Ignore)]
        public bool m_hasPortInfo;

        [JsonProperty("portInfo", NullValueHandling = NullValueHandling.Ignore)]
        public PortInfo m_portInfo;
    }

    /// <summary>
    /// Serves both as the main record inside IdInfo and as each element of PortInfo.m_idents, so
    /// any field added here appears in both places.
    /// </summary>
    [JsonObject]
    internal struct BasicIdInfo
    {
        [JsonProperty("input", NullValueHandling = NullValueHandling.Ignore)]
        public string m_input;

        [JsonProperty("output", NullValueHandling = NullValueHandling.Ignore)]
        public string m_output;

        [JsonProperty("displayVal", NullValueHandling = NullValueHandling.Ignore)]
        public string m_displayVal;

        [JsonProperty("class", NullValueHandling = NullValueHandling.Ignore)]
        public string m_class;

        [JsonProperty("name", NullValueHandling = NullValueHandling.Ignore)]
        public string m_name;        

        /// <summary>
        /// Null handling on value-type fields only affects reading; a JSON null is skipped and the
        /// field keeps its default of false.
        /// </summary>
        [JsonProperty("isValid", NullValueHandling = NullValueHandling.Ignore)]
        public bool m_isValid;

        [JsonProperty("isSupported", NullValueHandling = NullValueHandling.Ignore)]
        public bool m_isSupported;

        [JsonProperty("permid", NullValueHandling = NullValueHandling.Ignore)]
        public bool m_permid;
    }

    [JsonObject]
    internal struct PortInfo
    {
        [JsonProperty("isPort", NullValueHandling = NullValueHandling.Ignore)]
        public bool m_isPort;

        [JsonProperty("isIndex", NullValueHandling = NullValueHandling.Ignore)]
        public bool m_isIndex;
        
        /// <summary>
        /// Defaults to false when the key is absent from the JSON.
        /// </summary>
        [JsonProperty("bFetchedIdents", NullValueHandling = NullValueHandling.Ignore)]
        public bool m_bFetchedIdents;
        
        [JsonProperty("input", NullValueHandling = NullValueHandling.Ignore)]
        public string m_input;
        
        [JsonProperty("prefix", NullValueHandling = NullValueHandling.Ignore)]
        public string m_prefix;
        
        [JsonProperty("path", NullValueHandling = NullValueHandling.Ignore)]
        public string m_path;
        
        [JsonProperty("filename", NullValueHandling = NullValueHandling.Ignore)]
        public string m_filename;
        
        [JsonProperty("ext", NullValueHandling = NullValueHandling.Ignore)]
        public string m_ext;
        
        [JsonProperty("desc", NullValueHandling = NullValueHandling.Ignore)]
        public string m_desc;

        /// <summary>
        /// The only reference-type collection in these structs; it stays null when the key is
        /// missing, so callers must check it before iterating.
        /// </summary>
        [JsonProperty("idents", NullValueHandling = NullValueHandling.Ignore)]
        public List<BasicIdInfo> m_idents;
    }
}
