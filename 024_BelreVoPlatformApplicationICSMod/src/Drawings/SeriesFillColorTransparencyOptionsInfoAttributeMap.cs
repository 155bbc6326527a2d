/*
 * Pairs a fill color option with a transparency percentage and maps the pair to chart attributes.
 * The fill color is handled by an inner SeriesFillColorInfoAttributeMap. The transparency is
 * written by this map itself, inverted onto a 0 to 255 scale, under every transparency name.
 * Reading takes whatever each part yields and keeps the current value for any part that yields
 * nothing.
 */
namespace BelreVo.Platform.Application.ICS.Model.Drawings
{
    using System.Collections.Generic;
    using System.Diagnostics.Contracts;
    using System.Globalization;
    using System.Linq;
    using ConfigurationOptions;
    using Utilities;

    /// <summary>
    /// Immutable; the constructor requires a fill color and a percentage from 0 to 100 inclusive.
    /// </summary>
    public class SeriesFillColorTransparencyOptionsInfo
    {
        private readonly SeriesFillColorInfo _seriesFillColorInfo;
        private readonly double _seriesTransparencyPercentage;

        public SeriesFillColorInfo FillColorInfo { get { return _seriesFillColorInfo; } }

        public double TransparencyPercentage { get { return _seriesTransparencyPercentage; } }

        public SeriesFillColorTransparencyOptionsInfo(SeriesFillColorInfo seriesFillColorInfo, double seriesTransparencyPercentage)
        {
            Contract.Requires(seriesFillColorInfo != null);
            Contract.Requires(seriesTransparencyPercentage <= 100.0);
            Contract.Requires(seriesTransparencyPercentage >= 0.0);
            _seriesFillColorInfo = seriesFillColorInfo;
            _seriesTransparencyPercentage = seriesTransparencyPercentage;
        }

        /// <summary>
        /// Arguments left null keep the current field, so With(null, 25.0) changes only the
        /// transparency; the result goes through the same range check.
        /// </summary>
        public SeriesFillColorTransparencyOptionsInfo With(SeriesFillColorInfo seriesFillColorInfo, double? seriesTransparencyPercentage)
        {
            return new SeriesFillColorTransparencyOptionsInfo(
                seriesFillColorInfo ?? FillColorInfo,
                seriesTransparencyPercentage ?? TransparencyPercentage);
        }
    }

    public class SeriesFillColorTransparencyOptionsInfoAttributeMap : ConfigurationOptionAttributeMap<SeriesFillColorTransparencyOptionsInfo>
    {
        private readonly SeriesFillColorInfoAttributeMap _seriesFillColorInfoAttributeMap;
        private readonly MasterSlaveAttributeNameCollection _fillTransparencyAttributeNameCollection;

        /// <summary>
        /// 100 × 2.55 = 255, so percentages from 0 to 100 map onto 0 to 255.
        /// </summary>
        private const double TransparencyConversionFactor = 2.55;

        public SeriesFillColorTransparencyOptionsInfoAttributeMap(
            ConfigurationOption<SeriesFillColorTransparencyOptionsInfo> defaultValue,
            ConfigurationOptionClassificationDescriptor classificationDescriptor,
            MasterSlaveAttributeNameCollection colorAttributes,
            EnableDisableAttributeNameValue enableDisableAttribute,
            MasterSlaveAttributeNameCollection fillTransparencyAttributes)
            : base(defaultValue, classificationDescriptor)
        {
            Contract.Requires(colorAttributes != null);
            Contract.Requires(enableDisableAttribute != null);
            Contract.Requires(fillTransparencyAttributes != null);
            _fillTransparencyAttributeNameCollection = fillTransparencyAttributes;
            // The inner map is built from the outer default's fill color, with the outer
            // descriptor and classification.
            var defaultSeriesFillColor = new ConfigurationOption<SeriesFillColorInfo>(defaultValue.Descriptor, defaultValue.Value.FillColorInfo);
            _seriesFillColorInfoAttributeMap = new SeriesFillColorInfoAttributeMap(
                defaultSeriesFillColor,
                classificationDescriptor,
                colorAttributes,
                enableDisableAttribute);
        }

        protected override IDictionary<string, string> GetAttributeKeyValueFromValueCore(SeriesFillColorTransparencyOptionsInfo optionValue)
        {
            Dictionary<string, string> returnAttributes = new Dictionary<string, string>();
            // Fill entries and transparency entries are both inserted with Add, so the color,
            // enable and transparency names must be distinct or Add throws.
            foreach (KeyValuePair<string, string> attr in _seriesFillColorInfoAttributeMap.GetAttributeKeyValueFromValue(optionValue.FillColorInfo))
            {
                returnAttributes.Add(attr.Key, attr.Value);
            }
            // Example: 40 percent transparency gives (100 − 40) × 2.55 = 153, which is written as
            // "153.00" in the invariant culture under each transparency name.
            double seriesFillTransparency = (100.0 - optionValue.TransparencyPercentage) * TransparencyConversionFactor;
            foreach (string attr in _fillTransparencyAttributeNameCollection)
            {
                returnAttributes.Add(attr, seriesFillTransparency.ToString("F2", CultureInfo.InvariantCulture));
            }
            return returnAttributes;
        }

        protected override ConfigurationOption<SeriesFillColorTransparencyOptionsInfo> GetConfigurationOptionCore(IDictionary<string, string> attributeKeyValues, SeriesFillColorTransparencyOptionsInfo currentOptionValue)
        {
            // currentOptionValue is dereferenced here, so it must not be null; a null result from
            // the inner map leaves seriesFillColor null, and With then keeps the current fill.
            ConfigurationOption<SeriesFillColorInfo> seriesFillColorOption = _seriesFillColorInfoAttributeMap.GetConfigurationOption(attributeKeyValues, currentOptionValue.FillColorInfo);
            SeriesFillColorInfo seriesFillColor = null;
            if (seriesFillColorOption != null)
            {
                seriesFillColor = seriesFillColorOption.Value;
            }

            double? seriesTransparency = ExtractDoubleValueFromAttributes(attributeKeyValues, _fillTransparencyAttributeNameCollection.MasterAttributeName);
            if (seriesTransparency != null)
            {
                // This reverses the write: 153 / 2.55 = 60, clamped to 0 to 100, then 100 − 60
                // gives 40 percent; a value of 300 gives about 117.6, which is clamped to 100, so
                // the transparency becomes 0.
                double transparencyPercentage = (double)seriesTransparency / TransparencyConversionFactor;
                if (transparencyPercentage > 100.0)
                {
                    transparencyPercentage = 100.0; 
                } 
                else if (transparencyPercentage < 0.0)
                {
                    transparencyPercentage = 0.0;
                }
                seriesTransparency = 100.0 - transparencyPercentage;
            }
            // A missing or unreadable transparency is still null here, so the current percentage
            // is kept.
            SeriesFillColorTransparencyOptionsInfo newValue = currentOptionValue.With(seriesFillColor, seriesTransparency);
            return new ConfigurationOption<SeriesFillColorTransparencyOptionsInfo>(Descriptor, newValue);
        }

        /// <summary>
        /// Returns null when the attribute is missing or when Convert yields NA.Val, so callers
        /// keep their current value.
        /// </summary>
        private double? ExtractDoubleValueFromAttributes(IDictionary<string, string> attributes, string attributeName)
        {
            string attrVal;
            if (!attributes.TryGetValue(attributeName, out attrVal))
            {
                return null;
            }
            double seriesTransparency = attrVal.Convert<double>();
            if (seriesTransparency == NA.Val)
            {
                return null;
            }
            return seriesTransparency;
        }

        public override IEnumerable<string> GetMappedAttributeList()
        {
            // Union drops names shared by the fill attributes and the transparency attributes.
            return
                _seriesFillColorInfoAttributeMap.GetMappedAttributeList()
                                                .Union(_fillTransparencyAttributeNameCollection);
        }
    }
}
