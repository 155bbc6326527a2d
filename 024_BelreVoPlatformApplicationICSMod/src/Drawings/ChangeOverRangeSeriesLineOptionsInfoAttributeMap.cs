/*
 * Maps a two-color line option to and from named attribute strings by splitting it into two child
 * maps: a line-options map that handles the up color, width and style, and a color map that
 * handles only the down color. Writing merges the two children's outputs. Reading asks each child
 * for its part and overlays whatever either returns onto the current value or the default.
 * SetServiceProvider forwards the provider to both children.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using BelreVo.Platform.Application.ICS.Model.Drawings.ConfigurationOptions;

namespace BelreVo.Platform.Application.ICS.Model.Drawings
{
    internal class ChangeOverRangeSeriesLineOptionsInfoAttributeMap : ConfigurationOptionAttributeMap<ChangeOverRangeSeriesLineOptionsInfo>
    {
        private readonly RequiredSeriesLineOptionsInfoAttributeMap _lineOptionsAttributeMap;
        private readonly SeriesColorInfoAttributeMap _lineDownColorAttributeMap;

        public ChangeOverRangeSeriesLineOptionsInfoAttributeMap(
            ConfigurationOption<ChangeOverRangeSeriesLineOptionsInfo> defaultOption,
            ConfigurationOptionClassificationDescriptor classificationDescriptor,
            MasterSlaveAttributeNameCollection lineUpColorAttributes,
            MasterSlaveAttributeNameCollection lineDownColorAttributes,
            MasterSlaveAttributeNameCollection lineWidthAttributes,
            MasterSlaveAttributeNameCollection lineStyleAttributes)
            : base(defaultOption, classificationDescriptor)
        {
            Contract.Requires(lineUpColorAttributes != null);
            Contract.Requires(lineDownColorAttributes != null);
            Contract.Requires(lineWidthAttributes != null);
            Contract.Requires(lineStyleAttributes != null);

            // The child's default is the default option seen as a single-color line, with the up
            // color as its line color, under the same descriptor.
            _lineOptionsAttributeMap = new RequiredSeriesLineOptionsInfoAttributeMap(
                new ConfigurationOption<SeriesLineOptionsInfo>(defaultOption.Descriptor, TranslateToSeriesLineOptionsInfo(defaultOption.Value)),
                classificationDescriptor,
                lineUpColorAttributes,
                lineWidthAttributes,
                lineStyleAttributes,
                false);
            // The down-color child gets the same descriptor and only the default's down color.
            _lineDownColorAttributeMap = new SeriesColorInfoAttributeMap(
                new ConfigurationOption<SeriesColorInfo>(defaultOption.Descriptor, defaultOption.Value.LineDownColor),
                classificationDescriptor,
                lineDownColorAttributes,
                false);
        }

        protected override IDictionary<string, string> GetAttributeKeyValueFromValueCore(ChangeOverRangeSeriesLineOptionsInfo optionValue)
        {
            var attributeKeyValueFromValue = _lineOptionsAttributeMap.GetAttributeKeyValueFromValue(TranslateToSeriesLineOptionsInfo(optionValue));

            // Down-color keys are added into the line-options child's result, so the two
            // children's attribute names must not overlap; adding a key already present to a
            // dictionary throws.
            foreach (var keyValue in _lineDownColorAttributeMap.GetAttributeKeyValueFromValue(optionValue.LineDownColor))
            {
                attributeKeyValueFromValue.Add(keyValue.Key, keyValue.Value);
            }

            return attributeKeyValueFromValue;
        }

        protected override ConfigurationOption<ChangeOverRangeSeriesLineOptionsInfo> GetConfigurationOptionCore(IDictionary<string, string> attributeKeyValues, ChangeOverRangeSeriesLineOptionsInfo currentOptionValue)
        {
            // With no current value, the map's default is the base to overlay onto.
            var optionValue = currentOptionValue ?? DefaultValue;
            var lineOptionsConfigurationOption = _lineOptionsAttributeMap.GetConfigurationOption(attributeKeyValues, TranslateToSeriesLineOptionsInfo(optionValue));
            SeriesLineOptionsInfo lineOptions = null;
            if (lineOptionsConfigurationOption != null)
                lineOptions = lineOptionsConfigurationOption.Value;

            var lineDownColorConfigurationOption = _lineDownColorAttributeMap.GetConfigurationOption(attributeKeyValues, optionValue.LineDownColor);
            SeriesColorInfo lineDownColor = null;
            if (lineDownColorConfigurationOption != null)
                lineDownColor = lineDownColorConfigurationOption.Value;

            // When both children return null, no attribute applied, and this map reports no option
            // either.
            if (lineOptions == null && lineDownColor == null)
                return null;

            // Each part is overlaid on its own; e.g. if only a down-color attribute was given, the
            // result keeps the current up color, width and style and takes the new down color.
            if (lineOptions != null)
            {
                optionValue = optionValue.With(lineWidth: lineOptions.LineWidth, lineStyle: lineOptions.LineStyle, lineUpColor: lineOptions.LineColor);
            }

            if (lineDownColor != null)
            {
                optionValue = optionValue.With(lineDownColor: lineDownColor);
            }

            return new ConfigurationOption<ChangeOverRangeSeriesLineOptionsInfo>(Descriptor, optionValue);
        }

        public override IEnumerable<string> GetMappedAttributeList()
        {
            // Union drops names that both children list, so each name appears once.
            return _lineOptionsAttributeMap.GetMappedAttributeList().Union(_lineDownColorAttributeMap.GetMappedAttributeList());
        }

        public override void SetServiceProvider(IServiceProvider serviceProvider)
        {
            Contract.Requires(serviceProvider != null);
            base.SetServiceProvider(serviceProvider);
            _lineDownColorAttributeMap.SetServiceProvider(serviceProvider);
            _lineOptionsAttributeMap.SetServiceProvider(serviceProvider);
        }

        /// <summary>
        /// Only the up color carries over; the down color is not part of SeriesLineOptionsInfo and
        /// is handled by the separate color child.
        /// </summary>
        private static SeriesLineOptionsInfo TranslateToSeriesLineOptionsInfo(ChangeOverRangeSeriesLineOptionsInfo input)
        {
            Contract.Requires(input != null);

            return new SeriesLineOptionsInfo(input.LineUpColor, input.LineWidth, input.LineStyle);
        }
    }
}
