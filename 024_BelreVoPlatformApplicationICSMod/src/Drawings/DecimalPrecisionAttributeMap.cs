using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using BelreVo.Platform.Application.ICS.Model.Drawings.ConfigurationOptions;
using BelreVo.Platform.Application.ICS.Utilities;

namespace BelreVo.Platform.Application.ICS.Model.Drawings
{
    /// <summary>
    /// An attribute map for a DecimalPrecision configuration option
    /// </summary>
    public class DecimalPrecisionAttributeMap : ConfigurationOptionAttributeMap<DecimalPrecision>
    {
        /// <summary>
        /// Holds attribute names
        /// </summary>
        private readonly MasterSlaveAttributeNameCollection _attributeNames;

        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="defaultOption">The default configuration option</param>
        /// <param name="classification">Classification</param>
        /// <param name="attributeNames">Collection of attribute names</param>
        public DecimalPrecisionAttributeMap(ConfigurationOption<DecimalPrecision> defaultOption, ConfigurationOptionClassificationDescriptor classification, MasterSlaveAttributeNameCollection attributeNames)
            : base(defaultOption, classification)
        {
            // Every mapped attribute name is enumerated in GetAttributeKeyValueFromValueCore, so a
            // null collection would fail there rather than here.
            Contract.Requires(attributeNames != null);
            
            _attributeNames = attributeNames;
        }

        /// <param name="optionValue">
        /// The current state of the ConfigurationOption</param>
        protected override IDictionary<string, string> GetAttributeKeyValueFromValueCore(DecimalPrecision optionValue)
        {
            var attributeKeyMap = new Dictionary<string, string>();

            // Empty or null names are skipped so that an unused slave slot produces no key.
            foreach (var attributeName in _attributeNames.Where(c => !string.IsNullOrEmpty(c)))
            {
                // Each non-empty name gets the same format string. For example, a precision of 2
                // yields "#.2f" for both the master and the slave attribute.
                attributeKeyMap[attributeName] = "#." + optionValue.Precision.ToString("D") + "f";
            }

            return attributeKeyMap;
        }

        /// <param name="attributeKeyValues">Attribute dictionary</param>
        /// <param name="currentOptionValue">Current option value</param>
        protected override ConfigurationOption<DecimalPrecision> GetConfigurationOptionCore(IDictionary<string, string> attributeKeyValues, DecimalPrecision currentOptionValue)
        {
            String attributeValue;

            // Only the master attribute is read back. Slave attributes are written but never used
            // to rebuild the option.
            if (!attributeKeyValues.TryGetValue(_attributeNames.MasterAttributeName, out attributeValue))
            {
                return null;
            }

            int precValue = NaConvert.Convert<int>(attributeValue);

            // An unparseable value converts to NA.Val, so it is treated the same as a missing
            // attribute. A null result means the option cannot be rebuilt from these attributes.
            if (precValue == NA.Val)
            {
                return null;
            }

            return new ConfigurationOption<DecimalPrecision>(Descriptor, new DefinedDecimalPrecision(precValue));
        }

        /// <summary>
        /// Gets the attribute mapped to the option
        /// </summary>
        public override IEnumerable<string> GetMappedAttributeList()
        {
            return _attributeNames;
        }
    }
}
