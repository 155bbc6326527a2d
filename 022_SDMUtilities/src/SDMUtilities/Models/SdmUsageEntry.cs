/*
 * Collects key/value pairs for a usage event. On Log, it sends the pairs whose key and value are
 * both non-blank to Logger.LogUsage as parallel name and value arrays, tagged with the entry's
 * usage type and the app name SDM. SdmUsageEntry starts with an Event pair, and optionally a
 * Source pair, under usage type SDM. CoiEventUsageEntry starts with an ActionID pair under
 * CoiEvent.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using EvtaTra.Utilities;

namespace SDMUtilities.Models
{
    /// <summary>
    /// Container for entry being logged via the <see cref="UsageLogger"/> class.
    /// </summary>
    public class UsageEntry
    {
        //Hardcoded value since it will never be anything else
        private const string SdmAppName = "SDM";

        /// <summary>
        /// Kept in insertion order; duplicate keys are allowed, and every non-blank one is sent.
        /// </summary>
        protected readonly List<KeyValuePair<string, string>> _properties;

        private readonly string _usageTypeName;

        public UsageEntry(string usageTypeName)
        {
            _properties = new List<KeyValuePair<string, string>>();
            _usageTypeName = usageTypeName;
        }


        protected Tuple<List<string>, List<string>> ToPropertyBag()
        {
            var properties = new List<string>();
            var values = new List<string>();
            foreach (var kvp in _properties)
            {
                // Blank pairs are dropped as a whole so the two lists stay index-aligned: [(Event,
                // Open), (Source, "")] gives ([Event], [Open]).
                if (!string.IsNullOrWhiteSpace(kvp.Key) && !string.IsNullOrWhiteSpace(kvp.Value))
                {
                    properties.Add(kvp.Key);
                    values.Add(kvp.Value);
                }
            }

            return new Tuple<List<string>, List<string>>(properties, values);
        }

        /// <summary>
        /// Logs this instance to the Core Engine Usage Logger
        /// </summary>
        public void Log()
        {
            var parameterBag = ToPropertyBag();
            // Nothing is cleared afterwards, so calling Log again sends the same properties again.
            Logger.LogUsage(_usageTypeName, SdmAppName, "", parameterBag.Item1.ToArray(), parameterBag.Item2.ToArray());
        }

        public void AddProperty(string propertyKey, string propertyValue)
        {
            AddProperty(new KeyValuePair<string, string>(propertyKey, propertyValue));
        }

        public void AddProperty(KeyValuePair<string, string> property)
        {
            _properties.Add(property);
        }
    }

    public class SdmUsageEntry : UsageEntry
    {
        public const string EventNamePropertyKey = "Event";
        public const string SourcePropertyKey = "Source";
        public SdmUsageEntry(string eventName)
            : base("SDM")
        {
            AddProperty(new KeyValuePair<string, string>(EventNamePropertyKey, eventName));
        }

        public SdmUsageEntry(string eventName,
                             string source)
            : this(eventName)
        {
            // A null or blank source is stored here but dropped when the entry is logged.
            _properties.Add(new KeyValuePair<string, string>(SourcePropertyKey, source));
        }
    }

    public class CoiEventUsageEntry : UsageEntry
    {
        private const string ActionIdPropertyKey = "ActionID";
        public CoiEventUsageEntry(string actionId)
            : base("CoiEvent")
        {
            AddProperty(new KeyValuePair<string, string>(ActionIdPropertyKey, actionId));
        }
    }
}
