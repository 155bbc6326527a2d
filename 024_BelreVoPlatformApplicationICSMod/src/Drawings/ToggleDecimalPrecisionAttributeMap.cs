/*
 * Maps a combined ToggleDecimalPrecision option to and from figure attributes by splitting it into
 * two parts. A bool toggle is handled by an inner ToggleOptionAttributeMap, and a DecimalPrecision
 * by an inner DecimalPrecisionAttributeMap. Writing merges the two inner attribute dictionaries.
 * Reading asks each inner map for its part and falls back to the current value for any part whose
 * attributes are absent. Both inner maps share this map's descriptor and classification, and each
 * takes its default from the matching part of the outer default option.
 */
using System.Collections.Generic;
using System.Linq;
using BelreVo.Platform.Application.ICS.Model.Drawings.ConfigurationOptions;

namespace BelreVo.Platform.Application.ICS.Model.Drawings
{
    public class ToggleDecimalPrecisionAttributeMap :
        ConfigurationOptionAttributeMap<ToggleDecimalPrecision>
    {
        #region Constructors

        public ToggleDecimalPrecisionAttributeMap(
            ConfigurationOption<ToggleDecimalPrecision> defaultOption,
            ConfigurationOptionClassificationDescriptor classificationDescriptor,
            MasterSlaveAttributeNameCollection toggleableOptionAttributeNames,
            MasterSlaveAttributeNameCollection decimalPrecisionAttributeNames)
            : base(defaultOption, classificationDescriptor)
        {
            System.Diagnostics.Contracts.Contract.Requires(toggleableOptionAttributeNames != null);
            System.Diagnostics.Contracts.Contract.Requires(decimalPrecisionAttributeNames != null);

            // The base constructor has already required defaultOption.Value to be non-null, so
            // reading its parts here is valid.
            var togglableDecimalPrecision = defaultOption.Value;

            _toggleableOptionAttributeMap = new ToggleOptionAttributeMap(new ConfigurationOption<bool>(Descriptor, togglableDecimalPrecision.IsEnabled), classificationDescriptor, toggleableOptionAttributeNames);
            _decimalPrecisionAttributeMap = new DecimalPrecisionAttributeMap(new ConfigurationOption<DecimalPrecision>(Descriptor, togglableDecimalPrecision.DecimalPrecision), classificationDescriptor, decimalPrecisionAttributeNames);
        }
        #endregion Constructors

        #region ConfigurationOptionAttributeMap<ToggleDecimalPrecision> Overrides

        public override IEnumerable<string> GetMappedAttributeList()
        {
            // Union drops names that appear in both inner lists, so each mapped attribute is
            // listed once.
            return _toggleableOptionAttributeMap.GetMappedAttributeList().Union(_decimalPrecisionAttributeMap.GetMappedAttributeList());
        }

        protected override IDictionary<string, string> GetAttributeKeyValueFromValueCore(ToggleDecimalPrecision optionValue)
        {
            var retVal = new Dictionary<string, string>();

            var toggleConfigOption = new ConfigurationOption<bool>(Descriptor, optionValue.IsEnabled);
            var decimalPrecisionConfigOption = new ConfigurationOption<DecimalPrecision>(Descriptor, optionValue.DecimalPrecision);

            // The two inner maps must not emit the same attribute name with different values.
            // Union removes only pairs that are equal in both key and value, and Add throws on a
            // repeated key.
            foreach (var attrValue in _toggleableOptionAttributeMap.GetAttributeKeyValue(toggleConfigOption).Union(_decimalPrecisionAttributeMap.GetAttributeKeyValue(decimalPrecisionConfigOption)))
            {
                retVal.Add(attrValue.Key, attrValue.Value);
            }

            return retVal;
        }

        protected override ConfigurationOption<ToggleDecimalPrecision> GetConfigurationOptionCore(IDictionary<string, string> attributeKeyValues, ToggleDecimalPrecision currentOptionValue)
        {
            // This calls the inner map's typed GetConfigurationOption, which leaves the inner keys
            // in the dictionary. When this map is reached through the non-generic
            // GetConfigurationOption, those keys are removed afterwards using the combined list
            // from GetMappedAttributeList.
            var toggleOption = this._toggleableOptionAttributeMap.GetConfigurationOption(attributeKeyValues, currentOptionValue.IsEnabled);
            // A null inner result means the toggle's attributes were absent, so the current flag
            // is kept.
            var isEnabledValue = toggleOption != null ? ConfigurationOption.TranslateOptionOrThrow<bool>(toggleOption).Value : currentOptionValue.IsEnabled;

            var decimalOption = this._decimalPrecisionAttributeMap.GetConfigurationOption(attributeKeyValues, currentOptionValue.DecimalPrecision);
            var decimalValue = decimalOption != null ? ConfigurationOption.TranslateOptionOrThrow<DecimalPrecision>(decimalOption).Value : currentOptionValue.DecimalPrecision;

            // Always returns a new option, never null, even when neither inner map found its
            // attributes. In that case the result equals the current value; for example, a current
            // value of (P, false) with only the toggle read as true gives (P, true).
            return new ConfigurationOption<ToggleDecimalPrecision>(this.Descriptor,
                new ToggleDecimalPrecision(decimalValue, isEnabledValue));
        }

        #endregion ConfigurationOptionAttributeMap<ToggleDecimalPrecision> Overrides

        #region Fields

        private readonly ToggleOptionAttributeMap _toggleableOptionAttributeMap;
        private readonly DecimalPrecisionAttributeMap _decimalPrecisionAttributeMap;

        #endregion Fields
    }
}
