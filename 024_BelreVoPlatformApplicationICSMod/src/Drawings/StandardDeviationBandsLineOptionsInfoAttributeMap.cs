/*
 * Maps the line options of three standard deviation bands to and from named attribute strings by
 * giving each band its own optional line-options child map, built from per-band color, width and
 * style attribute names. Writing wraps each band's options in an option under this map's
 * descriptor, asks the matching child for its pairs and merges all three. Reading asks each child
 * in band order, passing the band's current options when there is a current value, and builds the
 * result from whatever the children return. SetServiceProvider and GetMappedAttributeList both fan
 * out to the three children.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using BelreVo.Platform.Application.ICS.Model.Drawings.ConfigurationOptions;

namespace BelreVo.Platform.Application.ICS.Model.Drawings
{
    public class StandardDeviationBandsLineOptionsInfoAttributeMap : ConfigurationOptionAttributeMap<StandardDeviationBandsLineOptionsInfo>
    {
        private readonly OptionalSeriesLineOptionsInfoAttributeMap _firstDeviationOptionsAttributeMap;
        private readonly OptionalSeriesLineOptionsInfoAttributeMap _secondDeviationOptionsAttributeMap;
        private readonly OptionalSeriesLineOptionsInfoAttributeMap _thirdDeviationOptionsAttributeMap;

        /// <summary>
        /// Attribute names for the color, width and style of bands 1 to 3.
        /// </summary>
        public const string FirstBandSeriesFgColor = "RegressionStdDevBandFG1Color";
        public const string FirstBandSeriesFgWidth = "RegressionStdDevBandFG1Width";
        public const string FirstBandSeriesFgStyle = "RegressionStdDevBandFG1Style";
        public const string SecondBandSeriesFgColor = "RegressionStdDevBandFG2Color";
        public const string SecondBandSeriesFgWidth = "RegressionStdDevBandFG2Width";
        public const string SecondBandSeriesFgStyle = "RegressionStdDevBandFG2Style";
        public const string ThirdBandSeriesFgColor = "RegressionStdDevBandFG3Color";
        public const string ThirdBandSeriesFgWidth = "RegressionStdDevBandFG3Width";
        public const string ThirdBandSeriesFgStyle = "RegressionStdDevBandFG3Style";

        /// <summary>
        /// Takes the default value and, for each band, the MasterSlaveAttributeNameCollection for
        /// color, width and style; all nine collections must be non-null.
        /// </summary>
        public StandardDeviationBandsLineOptionsInfoAttributeMap(
            ConfigurationOption<StandardDeviationBandsLineOptionsInfo> defaultOption,
            ConfigurationOptionClassificationDescriptor classificationDescriptor,
            MasterSlaveAttributeNameCollection firstDeviationLineColorAttributes,
            MasterSlaveAttributeNameCollection firstDeviationLineWidthAttributes,
            MasterSlaveAttributeNameCollection firstDeviationLineStyleAttributes,
            MasterSlaveAttributeNameCollection secondDeviationLineColorAttributes,
            MasterSlaveAttributeNameCollection secondDeviationLineWidthAttributes,
            MasterSlaveAttributeNameCollection secondDeviationLineStyleAttributes,
            MasterSlaveAttributeNameCollection thirdDeviationLineColorAttributes,
            MasterSlaveAttributeNameCollection thirdDeviationLineWidthAttributes,
            MasterSlaveAttributeNameCollection thirdDeviationLineStyleAttributes)
            : base(defaultOption, classificationDescriptor)
        {
            Contract.Requires(firstDeviationLineColorAttributes != null);
            Contract.Requires(firstDeviationLineWidthAttributes != null);
            Contract.Requires(firstDeviationLineStyleAttributes != null);
            Contract.Requires(secondDeviationLineColorAttributes != null);
            Contract.Requires(secondDeviationLineWidthAttributes != null);
            Contract.Requires(secondDeviationLineStyleAttributes != null);
            Contract.Requires(thirdDeviationLineColorAttributes != null);
            Contract.Requires(thirdDeviationLineWidthAttributes != null);
            Contract.Requires(thirdDeviationLineStyleAttributes != null);

            // Descriptor is this map's own descriptor, already set by the base constructor, so
            // every child reports under it; each child's default is the matching band from the
            // default value.
            var firstBandOptions = new ConfigurationOption<OptionalSeriesLineOptionsInfo>(Descriptor, defaultOption.Value.FirstDeviationLineOptions);
            _firstDeviationOptionsAttributeMap = new OptionalSeriesLineOptionsInfoAttributeMap(firstBandOptions, classificationDescriptor, firstDeviationLineColorAttributes, firstDeviationLineWidthAttributes, firstDeviationLineStyleAttributes);

            var secondBandOptions = new ConfigurationOption<OptionalSeriesLineOptionsInfo>(Descriptor, defaultOption.Value.SecondDeviationLineOptions);
            _secondDeviationOptionsAttributeMap = new OptionalSeriesLineOptionsInfoAttributeMap(secondBandOptions, classificationDescriptor, secondDeviationLineColorAttributes, secondDeviationLineWidthAttributes, secondDeviationLineStyleAttributes);

            var thirdBandOptions = new ConfigurationOption<OptionalSeriesLineOptionsInfo>(Descriptor, defaultOption.Value.ThirdDeviationLineOptions);
            _thirdDeviationOptionsAttributeMap = new OptionalSeriesLineOptionsInfoAttributeMap(thirdBandOptions, classificationDescriptor, thirdDeviationLineColorAttributes, thirdDeviationLineWidthAttributes, thirdDeviationLineStyleAttributes);
        }

        public override void SetServiceProvider(IServiceProvider serviceProvider)
        {
            Contract.Requires(serviceProvider != null);
            // The base gets the provider first, then each band child in order.
            base.SetServiceProvider(serviceProvider);
            _firstDeviationOptionsAttributeMap.SetServiceProvider(serviceProvider);
            _secondDeviationOptionsAttributeMap.SetServiceProvider(serviceProvider);
            _thirdDeviationOptionsAttributeMap.SetServiceProvider(serviceProvider);
        }

        protected override IDictionary<string, string> GetAttributeKeyValueFromValueCore(StandardDeviationBandsLineOptionsInfo optionValue)
        {
            var attributeKeyValues = new Dictionary<string, string>();

            // Each band is wrapped under this map's descriptor because the children's
            // GetAttributeKeyValue takes a whole option rather than a bare value.
            var firstBandOptions = new ConfigurationOption<OptionalSeriesLineOptionsInfo>(Descriptor, optionValue.FirstDeviationLineOptions);
            var secondBandOptions = new ConfigurationOption<OptionalSeriesLineOptionsInfo>(Descriptor, optionValue.SecondDeviationLineOptions);
            var thirdBandOptions = new ConfigurationOption<OptionalSeriesLineOptionsInfo>(Descriptor, optionValue.ThirdDeviationLineOptions);

            // Union only drops pairs equal in both key and value, so one key with two different
            // values would reach Add and throw; the band attribute names must therefore be
            // distinct across bands.
            foreach (var keyValue in _firstDeviationOptionsAttributeMap.GetAttributeKeyValue(firstBandOptions).Union(_secondDeviationOptionsAttributeMap.GetAttributeKeyValue(secondBandOptions)).Union(_thirdDeviationOptionsAttributeMap.GetAttributeKeyValue(thirdBandOptions)))
            {
                attributeKeyValues.Add(keyValue.Key, keyValue.Value);
            }

            // The result is a new dictionary owned by the caller.
            return attributeKeyValues;
        }

        protected override ConfigurationOption<StandardDeviationBandsLineOptionsInfo> GetConfigurationOptionCore(
            IDictionary<string, string> attributeKeyValues,
            StandardDeviationBandsLineOptionsInfo currentOptionValue)
        {
            // Without a current value, each child gets null as its current band options.
            OptionalSeriesLineOptionsInfo firstDeviationLine = null;
            if (currentOptionValue != null)
            {
                firstDeviationLine = currentOptionValue.FirstDeviationLineOptions;
            }

            // All three children read from the same attributeKeyValues dictionary, one after
            // another in band order.
            var firstConfigurationOption = _firstDeviationOptionsAttributeMap.GetConfigurationOption(attributeKeyValues, firstDeviationLine);
            OptionalSeriesLineOptionsInfo firstOption = null;
            // A null option from a child leaves that band's slot null.
            if (firstConfigurationOption != null)
            {
                firstOption = firstConfigurationOption.Value;
            }

            OptionalSeriesLineOptionsInfo secondDeviationLine = null;
            if (currentOptionValue != null)
            {
                secondDeviationLine = currentOptionValue.SecondDeviationLineOptions;
            }

            // The second and third bands repeat the same steps, each with its own child map and
            // current band.
            var secondConfigurationOption = _secondDeviationOptionsAttributeMap.GetConfigurationOption(attributeKeyValues, secondDeviationLine);
            OptionalSeriesLineOptionsInfo secondOption = null;
            if (secondConfigurationOption != null)
            {
                secondOption = secondConfigurationOption.Value;
            }

            OptionalSeriesLineOptionsInfo thirdDeviationLine = null;
            if (currentOptionValue != null)
            {
                thirdDeviationLine = currentOptionValue.ThirdDeviationLineOptions;
            }

            var thirdConfigurationOption = _thirdDeviationOptionsAttributeMap.GetConfigurationOption(attributeKeyValues, thirdDeviationLine);
            OptionalSeriesLineOptionsInfo thirdOption = null;
            if (thirdConfigurationOption != null)
            {
                thirdOption = thirdConfigurationOption.Value;
            }

            // A current value always yields an option, even when every band came back null; the
            // three bands are passed to With positionally, first to third.
            if (currentOptionValue != null)
            {
                return new ConfigurationOption<StandardDeviationBandsLineOptionsInfo>(
                    Descriptor,
                    currentOptionValue.With(firstOption, secondOption, thirdOption));
            }

            // With nothing to overlay onto, a complete value needs all three bands; e.g. if the
            // third child returns null, no option is produced even though the first two were read.
            if (firstOption != null && secondOption != null && thirdOption != null)
            {
                return new ConfigurationOption<StandardDeviationBandsLineOptionsInfo>(
                    Descriptor,
                    new StandardDeviationBandsLineOptionsInfo(firstOption, secondOption, thirdOption));
            }

            // Null tells the caller that no option was set.
            return null;
        }

        public override IEnumerable<string> GetMappedAttributeList()
        {
            // Union removes duplicate names, so a name shared by more than one band is listed
            // once.
            return _firstDeviationOptionsAttributeMap.GetMappedAttributeList().Union(_secondDeviationOptionsAttributeMap.GetMappedAttributeList()).Union(_thirdDeviationOptionsAttributeMap.GetMappedAttributeList());
        }
    }
}
