/*
 * Converts a required series line option (color, width, style) to and from a dictionary of
 * attribute names and string values. Color goes through an inner SeriesColorInfoAttributeMap
 * seeded with the default option's line color, and responsibleForSeriesNumber is passed through to
 * it. Width and style are written as the same integer under every name in their collections, and
 * only the master name is read back. SetServiceProvider passes the provider on to the inner map.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using BelreVo.Platform.Application.ICS.Model.Drawings.ConfigurationOptions;
using BelreVo.Platform.Application.ICS.Utilities;
using System.Globalization;
namespace BelreVo.Platform.Application.ICS.Model.Drawings
{
    /// <summary>
    /// Defines a map for attribute keys and values to configuration options
    /// for <see cref="SeriesLineOptionsInfo"/>.
    /// </summary>
    public class RequiredSeriesLineOptionsInfoAttributeMap :
        ConfigurationOptionAttributeMap<SeriesLineOptionsInfo>
    {
        private readonly MasterSlaveAttributeNameCollection _lineWidthAttributes;
        private readonly MasterSlaveAttributeNameCollection _lineStyleAttributes;
        private readonly SeriesColorInfoAttributeMap _lineColorAttributeMap;

        /// <summary>
        /// Creates a new instance of <see cref="RequiredSeriesLineOptionsInfoAttributeMap"/>.
        /// </summary>
        /// <param name="defaultOption">The default configuration option to use.</param>
        /// <param name="classificationDescriptor">The classification descriptor to use.</param>
        /// <param name="lineColorAttributes">The attributes to use for the line color.</param>
        /// <param name="lineWidthAttributes">The attributes to use for the line width.</param>
        /// <param name="lineStyleAttributes">The attributes to use for the line style.</param>
        /// <param name="responsibleForSeriesNumber">Whether this attribute map is responsible for the configuring the series number.</param>
        public RequiredSeriesLineOptionsInfoAttributeMap(
            ConfigurationOption<SeriesLineOptionsInfo> defaultOption,
            ConfigurationOptionClassificationDescriptor classificationDescriptor,
            MasterSlaveAttributeNameCollection lineColorAttributes,
            MasterSlaveAttributeNameCollection lineWidthAttributes,
            MasterSlaveAttributeNameCollection lineStyleAttributes,
            bool responsibleForSeriesNumber = true)
            : base(defaultOption, classificationDescriptor)
        {
            Contract.Requires(lineColorAttributes != null);
            Contract.Requires(lineWidthAttributes != null);
            Contract.Requires(lineStyleAttributes != null);

            _lineWidthAttributes = lineWidthAttributes;
            _lineStyleAttributes = lineStyleAttributes;
            // Unlike the optional map, the inner default color comes from defaultOption.Value, so
            // defaultOption and its Value must be non-null.
            _lineColorAttributeMap =
                new SeriesColorInfoAttributeMap(
                    new ConfigurationOption<SeriesColorInfo>(
                        defaultOption.Descriptor, defaultOption.Value.LineColor),
                    classificationDescriptor,
                    lineColorAttributes,
                    responsibleForSeriesNumber);
        }

        /// <summary>
        /// Overridden. <see cref="ConfigurationOptionAttributeMap{T}.GetAttributeKeyValueFromValueCore"/>.
        /// </summary>
        /// <param name="optionValue">The configuration option to convert.</param>
        /// <returns></returns>
        protected override IDictionary<string, string> GetAttributeKeyValueFromValueCore(
            SeriesLineOptionsInfo optionValue)
        {
            // Union removes identical pairs only; the same name with different values still
            // reaches the loop.
            var overallResults =
                _lineColorAttributeMap.GetAttributeKeyValueFromValue(optionValue.LineColor)
                                      .Union(ConvertIntToAttributeKeyValuePair       (optionValue.LineWidth, _lineWidthAttributes))
                                      .Union(ConvertIntToAttributeKeyValuePair       (optionValue.LineStyle, _lineStyleAttributes));

            var dictionary = new Dictionary<string, string>();

            foreach (var keyValuePair in overallResults)
            {
                // The indexer resolves clashing keys with the last value (style, then width, then
                // color) instead of throwing on duplicates as Add would.
                dictionary[keyValuePair.Key] = keyValuePair.Value;
            }

            return dictionary;
        }

        /// <summary>
        /// Deferred until enumerated. Each name gets an identical invariant-culture string, e.g. 2
        /// under three names gives three "2" entries.
        /// </summary>
        private IEnumerable<KeyValuePair<string, string>> ConvertIntToAttributeKeyValuePair(int input, IEnumerable<string> attributeNames)
        {
            Contract.Requires(attributeNames != null);

            foreach (string name in attributeNames)
            {
                yield return new KeyValuePair<string, string>(name, input.ToString(CultureInfo.InvariantCulture));

            }
        }

        /// <summary>
        /// Overridden. <see cref="ConfigurationOptionAttributeMap{T}.GetConfigurationOptionCore"/>.
        /// </summary>
        /// <param name="attributeKeyValues"></param>
        /// <param name="currentOptionValue"></param>
        /// <returns></returns>
        protected override ConfigurationOption<SeriesLineOptionsInfo> GetConfigurationOptionCore(
            IDictionary<string, string> attributeKeyValues, SeriesLineOptionsInfo currentOptionValue)
        {
            // The base is chosen before the color lookup, so the color map always receives a
            // current color, from the current value or the default, never null.
            SeriesLineOptionsInfo baseOption = currentOptionValue ?? DefaultValue;

            // A null result means the color attributes gave nothing, which leaves lineColor null
            // below.
            ConfigurationOption<SeriesColorInfo> colorOption =
                _lineColorAttributeMap.GetConfigurationOption(attributeKeyValues, currentOptionValue: baseOption.LineColor);
            
            SeriesColorInfo lineColor = null;
            if (colorOption != null)
            {
                lineColor = colorOption.Value;
            }

            // Only the master names are parsed; a missing key or an NA.Val result gives null.
            int? lineWidth = ExtractIntValueFromAttributes(attributeKeyValues, _lineWidthAttributes.MasterAttributeName);
            int? lineStyle = ExtractIntValueFromAttributes(attributeKeyValues, _lineStyleAttributes.MasterAttributeName);

            // With no color, width or style found, null tells the caller that this map supplies
            // nothing.
            if (lineColor == null &&
                !lineWidth.HasValue &&
                !lineStyle.HasValue)
            {
                return null;
            }

            // Parts that were not found are passed to With as null, on top of the current value or
            // the default.
            return new ConfigurationOption<SeriesLineOptionsInfo>(
                Descriptor,
                baseOption.With(lineColor, lineWidth, lineStyle));
        }

        /// <summary>
        /// Overridden. <see cref="ConfigurationOptionAttributeMap{T}.SetServiceProvider"/>.
        /// </summary>
        /// <param name="serviceProvider">Service Provider </param>
        public override void SetServiceProvider(IServiceProvider serviceProvider)
        {
            Contract.Requires(serviceProvider != null);
            base.SetServiceProvider(serviceProvider);
            // The inner color map only receives the provider through this forward.
            _lineColorAttributeMap.SetServiceProvider(serviceProvider);
        }

        /// <summary>
        /// TryGetValue keeps a missing key from throwing, and the NA.Val check turns the
        /// converter's "not available" result into null as well.
        /// </summary>
        private int? ExtractIntValueFromAttributes(IDictionary<string, string> attributes,
            string attributeName)
        {
            string stringValue;
            if (!attributes.TryGetValue(attributeName, out stringValue))
                return null;

            int parsedValue = NaConvert.Convert<int>(stringValue);
            if (parsedValue == NA.Val)
                return null;
            return parsedValue;
        }

        /// <summary>
        /// Overridden. <see cref="ConfigurationOptionAttributeMap{T}.GetMappedAttributeList"/>.
        /// </summary>
        /// <returns></returns>
        public override IEnumerable<string> GetMappedAttributeList()
        {
            // Lists every name this map writes, including non-master names it never reads, merged
            // with duplicates removed.
            return
                _lineColorAttributeMap.GetMappedAttributeList()
                                      .Union(_lineWidthAttributes)
                                      .Union(_lineStyleAttributes);
        }
    }
}
