using System.Collections.Generic;
using BelreVo.Platform.Application.ICS.Model.Drawings.ConfigurationOptions;

namespace BelreVo.Platform.Application.ICS.Model.Drawings
{
    /// <summary>
    /// Maps fibonacci labels fdschart attributes to the configuration option
    /// </summary>
    public sealed class FibonacciLabelsAttributeMap : ConfigurationOptionAttributeMap<FibonacciLabels>
    {
        /// <summary>
        /// The attribute name for the label type for fibonacci tools
        /// </summary>
        public const string FibonacciLabelType = "SeriesLabelsMask";

        private readonly Dictionary<FibonacciLabels, string> _optionToAttributeMap = new Dictionary<FibonacciLabels, string>();

        /// <summary>
        /// Constructor
        /// </summary>
        public FibonacciLabelsAttributeMap(ConfigurationOption<FibonacciLabels> defaultOption, ConfigurationOptionClassificationDescriptor classificationDescriptor)
            : base(defaultOption, classificationDescriptor)
        {
            // The chart stores the label mode as a mask string. ShowBoth is "-1", not the sum of
            // the percent and value masks.
            _optionToAttributeMap[FibonacciLabels.ShowBoth] = "-1";
            _optionToAttributeMap[FibonacciLabels.None] = "0";
            _optionToAttributeMap[FibonacciLabels.ShowPercent] = "1";
            _optionToAttributeMap[FibonacciLabels.ShowValue] = "2";
        }

        /// <summary>
        /// Gets the attribute key values that need to be updated for the specified configuration option
        /// </summary>
        /// <param name="optionValue">The option value to map to attribute values</param>
        /// <returns>Returns the dictionary of attributes to update</returns>
        protected override IDictionary<string, string> GetAttributeKeyValueFromValueCore(FibonacciLabels optionValue)
        {
            var attributesToUpdate = new Dictionary<string, string>();

            string fdsChartMask;
            // An option with no entry here produces an empty dictionary, so the chart attribute is
            // left unchanged.
            if (_optionToAttributeMap.TryGetValue(optionValue, out fdsChartMask))
            {
                attributesToUpdate[FibonacciLabelType] = fdsChartMask;
            }

            return attributesToUpdate;
        }

        /// <summary>
        /// Retrieve a ConfigurationOption object of type represented by this class from a dictionary
        /// of fds chart attribute key values
        /// </summary>
        /// <param name="attributeKeyValues">The dictionary of fds chart attribute key values</param>
        /// <param name="currentOptionValue"></param>
        protected override ConfigurationOption<FibonacciLabels> GetConfigurationOptionCore(
            IDictionary<string, string> attributeKeyValues,
            FibonacciLabels currentOptionValue)
        {
            string mask;
            // Returning null when the mask attribute is absent lets the base class decide what to
            // do, instead of keeping the current value here.
            if (!attributeKeyValues.TryGetValue(FibonacciLabelType, out mask))
            {
                return null;
            }

            var selectedOption = currentOptionValue;
            // A mask that matches no entry keeps the current option, so an unknown chart value
            // does not reset the setting.
            foreach (var maskKeyValue in _optionToAttributeMap)
            {
                if (maskKeyValue.Value == mask)
                {
                    selectedOption = maskKeyValue.Key;
                }
            }

            return new ConfigurationOption<FibonacciLabels>(Descriptor, selectedOption);
        }

        /// <summary>
        /// Gets the list of fds chart attributes that are used for the configuration option
        /// </summary>
        public override IEnumerable<string> GetMappedAttributeList()
        {
            return new List<string> { FibonacciLabelType };
        }
    }
}
