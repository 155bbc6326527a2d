/*
 * Holds the attributes that no other map claims, as a single Attributes-valued option whose
 * default is an empty Attributes. It declares no mapped names. For writing, it converts an
 * Attributes value into key/value pairs; for reading, it turns any non-empty dictionary into a new
 * Attributes.
 */
using System.Collections.Generic;
using System.Linq;
using BelreVo.Platform.Application.ICS.Model.Drawings.ConfigurationOptions;
using BelreVo.Platform.Application.ICS.Utilities;

namespace BelreVo.Platform.Application.ICS.Model.Drawings
{
    public class UnmanagedAttributeMap : ConfigurationOptionAttributeMap<Attributes>
    {
        #region Constructors

        /// <summary>
        /// The descriptor goes straight into the default option, and the base constructor then
        /// takes this map's Descriptor from that option.
        /// </summary>
        public UnmanagedAttributeMap(ConfigurationOptionDescriptor descriptor, ConfigurationOptionClassificationDescriptor classificationDescriptor)
            : base(new ConfigurationOption<Attributes>(descriptor, new Attributes()), classificationDescriptor)
        {
        }
        #endregion Constructors

        #region ConfigurationOptionAttributeMap<Attributes> Overrides

        protected override IDictionary<string, string> GetAttributeKeyValueFromValueCore(Attributes optionValue)
        {
            var retList = new Dictionary<string, string>();
            var attributes = optionValue.GetAllAttributes();

            foreach (var attribute in attributes)
            {
                var pair = FdsChartUtilities.GenerateAttributePair(attribute);
                // Add throws if two attributes produce the same key.
                retList.Add(pair.Key, pair.Value);
            }

            return retList;
        }
        
        protected override ConfigurationOption<Attributes> GetConfigurationOptionCore(
            IDictionary<string, string> attributeKeyValues,
            Attributes currentOptionValue)
        {
            System.Diagnostics.Contracts.Contract.Requires(attributeKeyValues != null);

            // An empty dictionary yields null, so no option is created when there are no leftover
            // attributes.
            if (!attributeKeyValues.Any())
            {
                return null;
            }

            var unmanagedAttributes = new Attributes();
            // Every entry is copied and currentOptionValue is not consulted. If other maps have
            // already removed their keys from the dictionary, only their leftovers end up here.
            foreach (var attr in attributeKeyValues)
            {
                unmanagedAttributes.Change(attr.Key, attr.Value);
            }

            return new ConfigurationOption<Attributes>(this.Descriptor, unmanagedAttributes);
        }

        #endregion ConfigurationOptionAttributeMap<Attributes> Overrides

        #region ConfigurationOptionAttributeMap Overrides

        public const string UnmanagedAttributeId = "UnmanagedAttributes";

        /// <summary>
        /// An empty list means the base GetConfigurationOption removes nothing from the caller's
        /// dictionary for this map.
        /// </summary>
        public override IEnumerable<string> GetMappedAttributeList()
        {
            return Enumerable.Empty<string>();
        }
        #endregion ConfigurationOptionAttributeMap Overrides
    }
}
