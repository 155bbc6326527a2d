/*
 * Converts a SeriesColorInfo option to the string attributes a chart control reads, and back
 * again. A color is written in one of two ways. It can go under a series-number attribute, which
 * leaves the color to the styleset. Or it can go as an integer color value under one primary
 * attribute name, plus secondary names that always get a concrete color. Reading checks the
 * primary attribute first and falls back to the series-number attribute. The styleset path without
 * series-number handling needs an IChartWrapper from the base class's service provider.
 */
namespace BelreVo.Platform.Application.ICS.Model.Drawings
{
    using System.Collections.Generic;
    using System.Diagnostics.Contracts;
    using System.Linq;
    using ConfigurationOptions;
    using Core;
    using General;
    using Utilities;

    public sealed class SeriesColorInfoAttributeMap : ConfigurationOptionAttributeMap<SeriesColorInfo>
    {
        public const string ForeGroundColor = "SeriesFGColor";
        public const string InteractionHandleColor = "InteractionHandleFGColor";
        public const string Label1Color = "SeriesLabel1FontColor";
        public const string Label2Color = "SeriesLabel2FontColor";
        /// <summary>
        /// Master attribute name from the constructor; reading checks it before the series-number
        /// attribute, and both modes may write to it.
        /// </summary>
        private string _primaryAttribute;

        /// <summary>
        /// Filled once by the constructor with two entries: series-number mode maps to the
        /// series-number attribute and explicit mode maps to the primary name; only its values are
        /// read, when the mapped attributes are listed.
        /// </summary>
        private readonly Dictionary<SeriesColorMode, string> _attributeMapping = new Dictionary<SeriesColorMode, string>();
        
        /// <summary>
        /// Secondary attribute names; in both modes each one is set to a concrete color value, so
        /// in styleset mode the series number is resolved through the chart wrapper for them.
        /// </summary>
        private readonly IEnumerable<string> _alwaysExplicitlySetAttributes = new List<string>();
        private readonly bool _handlesSeriesNumber = true; // it may not always be necessary to set the series number (i.e. on interaction handles as the primary attribute)

        public SeriesColorInfoAttributeMap(
            ConfigurationOption<SeriesColorInfo> defaultValue,
            ConfigurationOptionClassificationDescriptor classificationDescriptor,
            MasterSlaveAttributeNameCollection colorAttributes,
            bool responsibleForSeriesNumber)
            : base(defaultValue, classificationDescriptor)
        {
            Contract.Requires(colorAttributes != null);
            // primary attribute names may not be empty, as it represents what command the graph control will use (since secondary attributes can be ignored)
            Contract.Requires(!string.IsNullOrWhiteSpace(colorAttributes.MasterAttributeName));
            _handlesSeriesNumber = responsibleForSeriesNumber;
            _primaryAttribute = colorAttributes.MasterAttributeName;
            _alwaysExplicitlySetAttributes = colorAttributes.SlaveAttributeNames.ToList();
            Dictionary<SeriesColorMode, string> provisionalAttributeMapping = new Dictionary<SeriesColorMode, string>
            {
                { SeriesColorMode.StylesetSeriesNumber, FdsChartConstants.SeriesNumber },
                { SeriesColorMode.Explicit, _primaryAttribute }
            };

            // Dictionary.Add throws on a duplicate key, so the mapping can only be filled this
            // once; the two entries use distinct modes.
            SetAttributeKeyValueCollection(provisionalAttributeMapping);
        }

        public override IEnumerable<string> GetMappedAttributeList()
        {
            // Union drops names repeated across the mapping values and the secondary names, and
            // Append then adds the primary name once more, so with primary "A" and secondary "B"
            // the result has four entries: the series-number name, "A", "B" and "A" again.
            return System.Linq.Enumerable.Append(_attributeMapping.Values.Union(_alwaysExplicitlySetAttributes), _primaryAttribute);
        }

        private void SetAttributeKeyValueCollection(IEnumerable<KeyValuePair<SeriesColorMode, string>> attributeMap)
        {
            foreach (KeyValuePair<SeriesColorMode, string> kvp in attributeMap)
            {
                _attributeMapping.Add(kvp.Key, kvp.Value);
            }
        }

        protected override IDictionary<string, string> GetAttributeKeyValueFromValueCore(SeriesColorInfo optionValue)
        {
            // Only the two known modes write anything; any other mode returns an empty dictionary.
            Dictionary<string, string> attributes = new Dictionary<string, string>();
            if (optionValue.Mode == SeriesColorMode.StylesetSeriesNumber)
            {
                // With series-number handling on, only the series-number attribute is written and
                // the chart picks the color; with it off, the series number is turned into a color
                // through the chart wrapper and written under the primary name.
                if (_handlesSeriesNumber)
                {
                    //set the color mode to style set series number and it will handle the rest
                    attributes.Add(FdsChartConstants.SeriesNumber, optionValue.StylesetSeriesNumber.ToString("D"));
                }
                else
                {
                    //need to evaluate the series number to get the actual color
                    IChartWrapper chartWrapper = _serviceProvider.GetServiceOrThrow<IChartWrapper>();
                    int attributeValue = optionValue.StylesetSeriesNumber.GetSeriesColor(chartWrapper).ColorToFdsChartAttributeValue();
                    attributes.Add(_primaryAttribute, attributeValue.ToString("D"));
                }
                // Secondary names are set through the indexer, so a name matching one already
                // added overwrites it instead of throwing; each gets the color resolved from the
                // same series number.
                foreach (string alwaysExplicitlySetAttribute in _alwaysExplicitlySetAttributes)
                {
                    IChartWrapper chartWrapper = _serviceProvider.GetServiceOrThrow<IChartWrapper>();
                    int attributeValue = optionValue.StylesetSeriesNumber.GetSeriesColor(chartWrapper).ColorToFdsChartAttributeValue();
                    attributes[alwaysExplicitlySetAttribute] = attributeValue.ToString("D");
                }
            }
            else if (optionValue.Mode == SeriesColorMode.Explicit)
            {
                // The color is converted once, and the same decimal string goes to the primary
                // name and to every secondary name.
                int convertedColor = optionValue.ExplicitColor.ColorToFdsChartAttributeValue();
                string colorString = convertedColor.ToString("D");
                attributes[_primaryAttribute] = colorString;
                foreach (string alwaysExplicitlySetAttribute in _alwaysExplicitlySetAttributes)
                {
                    attributes[alwaysExplicitlySetAttribute] = colorString;
                }
            }

            return attributes;
        }

        /// <summary>
        /// The primary attribute takes precedence; the series-number attribute is used only when
        /// the primary one is absent, and when neither is present the result is null.
        /// </summary>
        protected override ConfigurationOption<SeriesColorInfo> GetConfigurationOptionCore(IDictionary<string, string> attributeKeyValues, SeriesColorInfo currentOptionValue)
        {
            ConfigurationOption<SeriesColorInfo> retVal = null;

            // Kept so that an explicit color read back still carries the current value's series
            // number, and so that a defaulted primary attribute restores that number.
            int? originalStylesetSeriesNumber = null;
            if (currentOptionValue != null)
            {
                originalStylesetSeriesNumber = currentOptionValue.StylesetSeriesNumber;
            }
            Dictionary<string, string> attributes
                = attributeKeyValues.ToDictionary(attr => attr.Key, attr => attr.Value);
            if (attributes.ContainsKey(_primaryAttribute))
            {
                SeriesColorMode mode = SeriesColorMode.Explicit;
                // The literal "ICS_ATTRIBUTE_DEFAULTED" marks the primary attribute as defaulted,
                // and that is read as styleset mode rather than as a color.
                if (attributes.ContainsKey(_primaryAttribute) &&
                    attributes[_primaryAttribute] == "ICS_ATTRIBUTE_DEFAULTED")
                {
                    //check if the attribute was defaulted which means use styleset style
                    mode = SeriesColorMode.StylesetSeriesNumber;
                }
                SeriesColorInfo seriesColorInfo = null;
                string primaryAttributeStr = attributes[_primaryAttribute];
                if (mode == SeriesColorMode.Explicit)
                {
                    //color was set to a tangible value
                    int primaryAttributeValue = primaryAttributeStr.Convert<int>();
                    // A value equal to NA.Val leaves seriesColorInfo null, so the current value is
                    // returned unchanged under this map's descriptor.
                    if (primaryAttributeValue != NA.Val)
                    {
                        seriesColorInfo = SeriesColorInfo.CreateFromColor(primaryAttributeValue.FdsChartAttributeValueToColor(), originalStylesetSeriesNumber);
                    }
                }
                else
                {
                    // With no current value, GetValueOrDefault gives series number 0.
                    seriesColorInfo = SeriesColorInfo.CreateSeriesNumber(originalStylesetSeriesNumber.GetValueOrDefault());
                }

                if (seriesColorInfo != null)
                {
                    retVal = new ConfigurationOption<SeriesColorInfo>(Descriptor, seriesColorInfo);
                }
                else
                {
                    //if not then just return the previous color info with the new composite key
                    retVal = new ConfigurationOption<SeriesColorInfo>(Descriptor, currentOptionValue);
                }
            }
            else if (attributes.ContainsKey(FdsChartConstants.SeriesNumber))
            {
                // int.TryParse leaves 0 on failure, so text such as "abc" gives series number 0,
                // while "3" gives 3.
                int ssnAttributeValue = 0;
                int.TryParse(attributes[FdsChartConstants.SeriesNumber], out ssnAttributeValue);
                return new ConfigurationOption<SeriesColorInfo>(
                    Descriptor,
                    SeriesColorInfo.CreateSeriesNumber(ssnAttributeValue));
            }
            return retVal;
        }
    }
}
