/*
 * Maps a boolean option to a set of enable/disable attributes made of one master attribute plus
 * slave attributes. Writing sets each attribute the collection enumerates to its enable or disable
 * text. Reading inspects only the master attribute and returns null when it is absent. The first
 * constructor builds the collection from plain attribute names using FdsChartConstants.True and
 * False as the texts; the second takes a prepared collection.
 */
using System.Collections.Generic;
using System.Linq;
using BelreVo.Platform.Application.ICS.Model.Drawings.ConfigurationOptions;
using BelreVo.Platform.Application.ICS.Utilities;

namespace BelreVo.Platform.Application.ICS.Model.Drawings
{
    public class ToggleOptionAttributeMap :
        ConfigurationOptionAttributeMap<bool>
    {
        #region Constructors

        public ToggleOptionAttributeMap(
            ConfigurationOption<bool> defaultOption,
            ConfigurationOptionClassificationDescriptor classificationDescriptor,
            MasterSlaveAttributeNameCollection attributeNames)
            : base(defaultOption, classificationDescriptor)
        {
            System.Diagnostics.Contracts.Contract.Requires(attributeNames != null);

            var masterAttributeNameValues =
                new EnableDisableAttributeNameValue(attributeNames.MasterAttributeName, FdsChartConstants.True, FdsChartConstants.False);
            var slaveAttributeNameValues =
                attributeNames.Select(s => new EnableDisableAttributeNameValue(s, FdsChartConstants.True, FdsChartConstants.False));

            _attributeNameValues = new EnableDisableMasterSlaveAttributeNameValueCollection(masterAttributeNameValues, slaveAttributeNameValues);
        }

        public ToggleOptionAttributeMap(
            ConfigurationOption<bool> defaultOption,
            ConfigurationOptionClassificationDescriptor classificationDescriptor,
            EnableDisableMasterSlaveAttributeNameValueCollection attributeNameValues)
            : base(defaultOption, classificationDescriptor)
        {
            System.Diagnostics.Contracts.Contract.Requires(attributeNameValues != null);

            this._attributeNameValues = attributeNameValues;
        }
        #endregion Constructors

        #region ConfigurationOptionAttributeMap<bool> Overrides

        protected override IDictionary<string, string> GetAttributeKeyValueFromValueCore(bool optionValue)
        {
            var retVal = new Dictionary<string, string>();

            // Entries with null or empty names are skipped. Assigning through the indexer rather
            // than Add means a repeated name keeps its last value instead of throwing.
            foreach (var attributeNameValue in _attributeNameValues.Where(c => !string.IsNullOrEmpty(c.AttributeName)))
            {
                // For example, an optionValue of true with entries named M and S writes each of M
                // and S to its own enable text.
                retVal[attributeNameValue.AttributeName] = optionValue ? attributeNameValue.AttributeEnableValue : attributeNameValue.AttributeDisableValue;
            }
            return retVal;
        }

        protected override ConfigurationOption<bool> GetConfigurationOptionCore(
            IDictionary<string, string> attributeKeyValues,
            bool currentOptionValue)
        {
            string stringValue;
            // Only the master attribute decides the value; slave attributes are never read here.
            if (!attributeKeyValues.TryGetValue(_attributeNameValues.MasterEnableDisableAttributeNameValue.AttributeName, out stringValue))
            {
                return null;
            }
            var retVal = false;
            // An exact match with the master's enable text gives true. Any other text goes to
            // TryParseTemplateBool, and whatever that call leaves in retVal, which starts as
            // false, becomes the result.
            if (stringValue == _attributeNameValues.MasterEnableDisableAttributeNameValue.AttributeEnableValue)
            {
                retVal = true;
            }
            else
            {
                FdsChartUtilities.TryParseTemplateBool(stringValue, ref retVal);
            }

            return new ConfigurationOption<bool>(Descriptor, retVal);
        }

        public override IEnumerable<string> GetMappedAttributeList()
        {
            // These names are the keys the base GetConfigurationOption strips from the caller's
            // dictionary after reading, including slave names that reading never inspects.
            return _attributeNameValues.Select(attr => attr.AttributeName);
        }
        #endregion ConfigurationOptionAttributeMap<bool> Overrides

        #region Fields

        private readonly EnableDisableMasterSlaveAttributeNameValueCollection _attributeNameValues;
        #endregion Fields
    }
}
