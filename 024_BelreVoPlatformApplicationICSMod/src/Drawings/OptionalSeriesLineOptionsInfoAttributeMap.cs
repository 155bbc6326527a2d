/*
 * Converts a series line option (color, width, style and an on/off flag) to and from a flat
 * dictionary of attribute names and string values. The color part goes to an inner
 * SeriesColorInfoAttributeMap, while width and style are written as integers under every name in
 * their collections and read back only from the master name. A disabled line is written by putting
 * the invisible style on the master style name. When reading, that value becomes IsLineEnabled =
 * false. SetServiceProvider passes the provider on to the inner color map.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Globalization;
using System.Linq;
using BelreVo.Platform.Application.ICS.Model.Drawings.ConfigurationOptions;
using BelreVo.Platform.Application.ICS.Utilities;

namespace BelreVo.Platform.Application.ICS.Model.Drawings
{
    /// <summary>
    /// Defines a map for attribute keys and values to configuration options
    /// for <see cref="OptionalSeriesLineOptionsInfo"/>.
    /// </summary>
    public class OptionalSeriesLineOptionsInfoAttributeMap :
        ConfigurationOptionAttributeMap<OptionalSeriesLineOptionsInfo>
    {
        /// <summary>
        /// Sentinel style that stands for "line disabled" in both directions; it is never stored as
        /// LineStyle in the option itself.
        /// </summary>
        private const int InvisibleLineStyle = 5;

        private readonly MasterSlaveAttributeNameCollection _lineWidthAttributes;
        private readonly MasterSlaveAttributeNameCollection _lineStyleAttributes;
        /// <summary>
        /// Built with its own default (series number 0) and responsibleForSeriesNumber: false,
        /// rather than taking the color from defaultOption.
        /// </summary>
        private readonly SeriesColorInfoAttributeMap _lineColorAttributeMap;

        /// <summary>
        /// Creates a new instance of <see cref="OptionalSeriesLineOptionsInfoAttributeMap"/>.
        /// </summary>
        /// <param name="defaultOption">The default configuration option to use.</param>
        /// <param name="classificationDescriptor">The classification descriptor to use.</param>
        /// <param name="lineColorAttributes">The attributes to use for the line color.</param>
        /// <param name="lineWidthAttributes">The attributes to use for the line width.</param>
        /// <param name="lineStyleAttributes">The attributes to use for the line style.</param>
        public OptionalSeriesLineOptionsInfoAttributeMap(
            ConfigurationOption<OptionalSeriesLineOptionsInfo> defaultOption,
            ConfigurationOptionClassificationDescriptor classificationDescriptor,
            MasterSlaveAttributeNameCollection lineColorAttributes,
            MasterSlaveAttributeNameCollection lineWidthAttributes,
            MasterSlaveAttributeNameCollection lineStyleAttributes)
            : base(defaultOption, classificationDescriptor)
        {
            Contract.Requires(lineColorAttributes != null);
            Contract.Requires(lineWidthAttributes != null);
            Contract.Requires(lineStyleAttributes != null);

            _lineWidthAttributes = lineWidthAttributes;
            _lineStyleAttributes = lineStyleAttributes;
            _lineColorAttributeMap =
                new SeriesColorInfoAttributeMap(
                    new ConfigurationOption<SeriesColorInfo>(
                        defaultOption.Descriptor,
                        SeriesColorInfo.CreateSeriesNumber(0)),
                    classificationDescriptor,
                    lineColorAttributes,
                    responsibleForSeriesNumber: false);
        }

        /// <summary>
        /// Overridden. <see cref="ConfigurationOptionAttributeMap{T}.GetAttributeKeyValueFromValueCore"/>.
        /// </summary>
        /// <param name="optionValue">The configuration option to convert.</param>
        /// <returns></returns>
        protected override IDictionary<string, string> GetAttributeKeyValueFromValueCore(
            OptionalSeriesLineOptionsInfo optionValue)
        {
            // Union drops exact duplicate pairs, but one name shared between collections with
            // different values survives twice; the loop below resolves that.
            var overallResults =
              _lineColorAttributeMap.GetAttributeKeyValueFromValue(optionValue.LineColor)
                .Union(ConvertIntToAttributeKeyValuePair       (optionValue.LineWidth, _lineWidthAttributes))
                .Union(ConvertIntToAttributeKeyValuePair       (optionValue.LineStyle, _lineStyleAttributes));

            var dictionary = new Dictionary<string, string>();

            // The indexer instead of Add means a repeated key keeps the last value (style beats
            // width, width beats color) rather than throwing.
            foreach (var keyValuePair in overallResults)
            {
                dictionary[keyValuePair.Key] = keyValuePair.Value;
            }

            // Only the master style name is overwritten; the other style names keep the real
            // LineStyle, e.g. style 2 disabled gives master "5" and the others "2".
            if (!optionValue.IsLineEnabled)
            {
                dictionary[_lineStyleAttributes.MasterAttributeName] = InvisibleLineStyle.ToString("D");
            }

            return dictionary;
        }

        /// <summary>
        /// Overridden. <see cref="ConfigurationOptionAttributeMap{T}.SetServiceProvider"/>.
        /// </summary>
        /// <param name="serviceProvider"></param>
        public override void SetServiceProvider(IServiceProvider serviceProvider)
        {
            Contract.Requires(serviceProvider != null);
            base.SetServiceProvider(serviceProvider);
            // Without this the inner color map would never get a provider from this map.
            _lineColorAttributeMap.SetServiceProvider(serviceProvider);
        }

        /// <summary>
        /// Lazy: nothing runs until Union enumerates it. An empty name collection yields no pairs,
        /// and the invariant culture keeps the text independent of the machine's culture.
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
        protected override ConfigurationOption<OptionalSeriesLineOptionsInfo> GetConfigurationOptionCore(
            IDictionary<string, string> attributeKeyValues, OptionalSeriesLineOptionsInfo currentOptionValue)
        {
            // note: don't make currentOptionValue non-null, since we need to calculate
            // LineColor first, which may want to only take on non-null values.
            SeriesColorInfo currentColorValue = null;
            // currentOptionValue may be null here, so the color map gets null and can decide for
            // itself what a missing current color means.
            if (currentOptionValue != null)
            {
                currentColorValue = currentOptionValue.LineColor;
            }
            ConfigurationOption<SeriesColorInfo> colorOption =
                _lineColorAttributeMap.GetConfigurationOption(attributeKeyValues,
                    currentOptionValue: currentColorValue);
            
            SeriesColorInfo lineColor = null;
            if (colorOption != null)
            {
                lineColor = colorOption.Value;
            }

            // Only master names are read back, so values under the other names are ignored.
            int? lineWidth      = ExtractIntValueFromAttributes(attributeKeyValues, _lineWidthAttributes.MasterAttributeName);
            int? lineStyle      = ExtractIntValueFromAttributes(attributeKeyValues, _lineStyleAttributes.MasterAttributeName);
            bool? isLineEnabled = null;

            // Deal with special case: line style 5 is an "invisible" line style used by charting
            // modules that do not have line style 0, so it marks the line as disabled.
            if (lineStyle.HasValue && lineStyle.Value == InvisibleLineStyle)
            {
                isLineEnabled = false;
                // The real style is not in the attributes, so it is taken from the current value
                // or the default. For example, master "5" with current style 3 gives isLineEnabled
                // false and lineStyle 3, while master "4" gives true and 4.
                lineStyle = currentOptionValue == null ? DefaultValue.LineStyle : currentOptionValue.LineStyle;
            }
            else if (lineStyle.HasValue)
            {
                isLineEnabled = true;
            }

            // Nothing usable was found, so null tells the caller this map has no opinion, instead
            // of producing an option equal to the base.
            if (lineColor == null &&
                !lineWidth.HasValue &&
                !lineStyle.HasValue &&
                !isLineEnabled.HasValue)
            {
                return null;
            }

            // The new option is built on the current value, or the default when there is none,
            // with null handed over for each part the attributes did not supply.
            OptionalSeriesLineOptionsInfo baseOption = currentOptionValue ?? DefaultValue;

            return new ConfigurationOption<OptionalSeriesLineOptionsInfo>(
                Descriptor,
                baseOption.With(lineColor, lineWidth, lineStyle, isLineEnabled));
        }

        /// <summary>
        /// A missing key gives null, and so does any text that NaConvert turns into NA.Val, so "not
        /// available" and "absent" look the same to callers.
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
            // The names for color, width and style are merged with duplicates removed, including
            // the names that are written but never read.
            return
                _lineColorAttributeMap.GetMappedAttributeList()
                                      .Union(_lineWidthAttributes)
                                      .Union(_lineStyleAttributes);
        }
    }
}
