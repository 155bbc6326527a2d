using System;
using System.Collections.Generic;
using System.Linq;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using Newtonsoft.Json.Linq;

namespace ScriptBuilder
{
    public enum GroupByType
    {
        ID,
        ITEM
    };

    public enum ComponentType
    {
        BASIC_COMPONENT,
        EXISTING_COMPONENT,
        FILE
    };

    public class JsonComponent
    {
        public JObject definition;
        public JObject scriptArgs;
    };

    /// <summary>
    /// Represents the info for how to apply an action
    /// received from the UI to the specified ScriptItems.
    /// </summary>
    public class ActionArgs
    {
        [JsonConverter(typeof(StringEnumConverter))]
        public OutputType outputType;

        [JsonProperty(PropertyName = "type")]
        [JsonConverter(typeof(LegacyActionEnumConverter))]
        public OutputType legacyOutputType = OutputType.NONE;

        [JsonConverter(typeof(StringEnumConverter))]
        public GroupByType groupBy;

        [JsonConverter(typeof(StringEnumConverter))]
        public SeparateByType separateBy;

        /// <summary>
        /// An item for each ticker which is what gets put into the control panel
        /// </summary>
        public List<string> tickers;

        /// <summary>
        /// Gets populated when we do the vault query.  Elements are in the same order as "tickers"
        /// </summary>
        public List<TickerGuidPair> tickerGuids;

        /// <summary>
        /// Are the tickers specified from the vault or from the user
        /// </summary>
        public bool useVault;
    };

    /// <summary>
    /// We use this object to represtent a token of each ticker
    /// We do both tickergrouping and guidcaching within this structure.
    /// This system works currently at the level of an individual item within an action,
    /// though i think going forward will be at the action level.
    /// </summary>
    [JsonObject]
    public class TickerGuidPair : IComparable
    {
        public string Symbol;
        public string Guid;

        public String parentSymbol;
        public string parentGuid;
        public Dictionary<String, String> childDictionary;

        public int CompareTo(object obj)
        {
            TickerGuidPair otherPair = (TickerGuidPair)obj;
            return String.Compare(Symbol, otherPair.Symbol);
        }
    }

    public class ScriptItem
    {
        [JsonConverter(typeof(StringEnumConverter))]
        public ComponentType type;
        public JObject definition;
        [JsonProperty(PropertyName= "base")]
        public string baseComponent;
        public JObject additionalArgs;
        public string fileName;

        [JsonIgnore]
        public string description;
        public string scriptDocument;
        public bool dirty;
        public bool requiresScriptDocument;
        public bool ignoresTickers;
        public bool unableToEdit;

        [JsonIgnore]
        public string component_name;

        [JsonProperty(PropertyName="guid")]
        public string GuidString;
    }

    public class ScriptAction
    {
        public ActionArgs args;
        public List<ScriptItem> items;
    }

    [JsonObject]
    public class Script
    {
        public int version;
        public Dictionary<string, JsonComponent> components;
        public List<ScriptAction> script;

        [JsonIgnore]
        public List<Instruction.UnderlyingGuids> uncheckedInstructions;

        [JsonProperty(PropertyName="uncheckedInstructions")]
        public List<string> uncheckedInstructionsString;

        public string destinationDirectory;
    }
}
