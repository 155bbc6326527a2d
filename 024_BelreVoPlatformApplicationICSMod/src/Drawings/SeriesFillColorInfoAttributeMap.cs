/*
 * Maps a fill option, an on/off flag plus a color, to an enable attribute and a set of color
 * attributes, and back. Writing sets the enable attribute and every color name in both cases,
 * using black when fill is off. Reading lets the disable value win and otherwise takes the color
 * under the master name.
 */
namespace BelreVo.Platform.Application.ICS.Model.Drawings
{
    using System.Collections.Generic;
    using System.Diagnostics.Contracts;
    using System.Linq;
    using System.Windows.Media;
    using ConfigurationOptions;
    using Core.Collections;
    using Utilities;

    public class SeriesFillColorInfoAttributeMap : ConfigurationOptionAttributeMap<SeriesFillColorInfo>
    {
        /// <summary>
        /// Writing walks every name this collection enumerates; reading uses only
        /// MasterAttributeName.
        /// </summary>
        private readonly MasterSlaveAttributeNameCollection _fillColorAttributeNameCollection;
        /// <summary>
        /// Attribute name together with its enable and disable values.
        /// </summary>
        private readonly EnableDisableAttributeNameValue _enableDisableAttribute;

        public SeriesFillColorInfoAttributeMap(
            ConfigurationOption<SeriesFillColorInfo> defaultValue,
            ConfigurationOptionClassificationDescriptor classificationDescriptor,
            MasterSlaveAttributeNameCollection colorAttributes,
            EnableDisableAttributeNameValue enableDisableAttribute)
            : base(defaultValue, classificationDescriptor)
        {
            Contract.Requires(colorAttributes != null);
            Contract.Requires(enableDisableAttribute != null);
            _fillColorAttributeNameCollection = colorAttributes;
            _enableDisableAttribute = enableDisableAttribute;
        }

        protected override IDictionary<string, string> GetAttributeKeyValueFromValueCore(SeriesFillColorInfo optionValue)
        {
            Dictionary<string, string> attributes = new Dictionary<string, string>();
            if (optionValue.FillEnabled)
            {
                attributes.Add(_enableDisableAttribute.AttributeName, _enableDisableAttribute.AttributeEnableValue);
                string attributeValue = optionValue.FillColor.ColorToFdsChartAttributeValue().ToString("D");
                // The indexer is used rather than Add, so a color name equal to the enable
                // attribute name overwrites its value instead of throwing.
                foreach (string attribute in _fillColorAttributeNameCollection)
                {
                    attributes[attribute] = attributeValue;
                }
            }
            else
            {

                attributes.Add(_enableDisableAttribute.AttributeName, _enableDisableAttribute.AttributeDisableValue);
                foreach (string attribute in _fillColorAttributeNameCollection)
                {
                    // With fill off, the color attributes still get a value, black in the chart's
                    // integer form, so they are never left out of the result.
                    attributes[attribute] = Colors.Black.ColorToFdsChartAttributeValue().ToString("D");
                }
            }

            return attributes;
        }

        protected override ConfigurationOption<SeriesFillColorInfo> GetConfigurationOptionCore(IDictionary<string, string> attributeKeyValues, SeriesFillColorInfo currentOptionValue)
        {
            // The disable value is checked first, so it wins even when a color attribute is
            // present; no other value of the enable attribute is compared.
            if (attributeKeyValues.ContainsKey(_enableDisableAttribute.AttributeName) && attributeKeyValues[_enableDisableAttribute.AttributeName] == _enableDisableAttribute.AttributeDisableValue)
            {
                return new ConfigurationOption<SeriesFillColorInfo>(
                    Descriptor,
                    SeriesFillColorInfo.CreateFromDisabled());
            }
            if (attributeKeyValues.ContainsKey(_fillColorAttributeNameCollection.MasterAttributeName))
            {
                int fillColorCandidate = attributeKeyValues[_fillColorAttributeNameCollection.MasterAttributeName].Convert<int>();
                // A missing master color, or one converting to NA.Val, falls through to null even
                // when the enable attribute holds its enable value.
                if (fillColorCandidate != NA.Val)
                {
                    Color newFillColor = fillColorCandidate.FdsChartAttributeValueToColor();
                    return new ConfigurationOption<SeriesFillColorInfo>(
                        Descriptor,
                        SeriesFillColorInfo.CreateFromColor(newFillColor));
                }
            }
            return null;
        }

        public override IEnumerable<string> GetMappedAttributeList()
        {
            // Union drops the enable name if it already appears among the color names.
            return _fillColorAttributeNameCollection.Union(SingletonEnumerable.Create(_enableDisableAttribute.AttributeName));
        }
    }
}
