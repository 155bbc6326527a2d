using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Globalization;
using System.Linq;
using System.Text;
using BelreVo.Platform.Application.ICS.Model.Drawings.ConfigurationOptions;

namespace BelreVo.Platform.Application.ICS.Model.Drawings
{
    /// <summary>
    /// Maps Fibonacci tool levels fdschart attributes to the configuration option
    /// </summary>
    public class FibonacciLevelsAttributeMap : ConfigurationOptionAttributeMap<FibonacciLevels>
    {
        private readonly string _fibonacciLevelsCollectionAttributeName;
        private readonly string _fibonacciLevelsSelectedAttributeName;
        private const char FibonacciLevelsFdsChartDelimiter = ';';

        /// <summary>
        /// The fdschart attribute name for the Fibonacci Levels
        /// </summary>
        public const string FibonacciLevels = "FibonacciLevels";

        /// <summary>
        /// The fdschart attribute name for the Fibonacci Levels concatenated string
        /// </summary>
        public const string FibonacciLevelsCollection = "DrawingToolsLevels";

        /// <summary>
        /// Constructor
        /// </summary>
        public FibonacciLevelsAttributeMap(ConfigurationOption<FibonacciLevels> defaultOption, ConfigurationOptionClassificationDescriptor descriptor)
            : this(defaultOption, descriptor, FibonacciLevelsCollection, FibonacciLevels)
        {
        }

        /// <summary>
        /// Constructor for the fibonacci attribute map
        /// </summary>
        /// <param name="defaultOption">default option for the configuration option</param>
        /// <param name="descriptor">configuration option classification descriptor</param>
        /// <param name="fibonacciLevelsCollectionAttributeName">name for the fibonacci levels concatenated string fdschart attribute</param>
        /// <param name="fibonacciLevelsSelectedAttributeName">name for the fibonacci levels mask fdschart attribute</param>
        private FibonacciLevelsAttributeMap(ConfigurationOption<FibonacciLevels> defaultOption, ConfigurationOptionClassificationDescriptor descriptor,
            string fibonacciLevelsCollectionAttributeName, string fibonacciLevelsSelectedAttributeName) : base(defaultOption, descriptor)
        {
            // Blank names would produce attribute keys that the chart could never read back.
            if (string.IsNullOrWhiteSpace(fibonacciLevelsCollectionAttributeName)) throw new System.ArgumentException();
            if (string.IsNullOrWhiteSpace(fibonacciLevelsSelectedAttributeName)) throw new System.ArgumentException();

            _fibonacciLevelsCollectionAttributeName = fibonacciLevelsCollectionAttributeName;
            _fibonacciLevelsSelectedAttributeName = fibonacciLevelsSelectedAttributeName;
        }

        /// <summary>
        /// Retrieve a ConfigurationOption object of type represented by this class from a dictionary
        /// of fds chart attribute key values
        /// </summary>
        /// <param name="attributeKeyValues">The dictionary of fds chart attribute key values</param>
        /// <param name="currentOptionValue"></param>
        /// <returns>The created configuration option</returns>
        protected override ConfigurationOption<FibonacciLevels> GetConfigurationOptionCore(IDictionary<string, string> attributeKeyValues, FibonacciLevels currentOptionValue)
        {
            string selectedLevelsString;
            attributeKeyValues.TryGetValue(FibonacciLevels, out selectedLevelsString);
            string valueString;
            attributeKeyValues.TryGetValue(FibonacciLevelsCollection, out valueString);

            // Both the concatenated values and the selection mask must be present. If either is
            // missing, the method returns null instead of a partial set.
            if ((valueString == null) || (selectedLevelsString == null))
            {
                return null;
            }

            // The writer always adds a trailing ';', so the last token is empty and is dropped
            // because it fails to parse.
            var valueTokens = valueString.Split(FibonacciLevelsFdsChartDelimiter);

            int selectedLevels;
            // An unparsable mask becomes 0, which selects no levels and yields an empty set rather
            // than keeping the current value.
            int.TryParse(selectedLevelsString, out selectedLevels);

            var fibonacciLevels = new List<double>();
            for (int index = 0; index < valueTokens.Length; index++)
            {
                double fibonacciLevel;

                // Bit i of the mask selects token i. For example, the mask 5 (binary 101) with
                // values "0;0.5;1;" keeps 0 and 1. With an int mask, only the first 31 tokens can
                // ever be selected.
                if (((selectedLevels & (1 << index)) > 0) && double.TryParse(valueTokens[index], NumberStyles.Float, CultureInfo.InvariantCulture, out fibonacciLevel))
                {
                    fibonacciLevels.Add(fibonacciLevel);
                }
            }

            return new ConfigurationOption<FibonacciLevels>(Descriptor, new FibonacciLevels(fibonacciLevels));
        }

        /// <summary>
        /// Gets the attribute key values that need to be updated for the specified configuration option
        /// </summary>
        /// <param name="optionValue">The option value to map to attribute values</param>
        /// <returns>A dictionary of the attribute key values to update</returns>
        protected override IDictionary<string, string> GetAttributeKeyValueFromValueCore(FibonacciLevels optionValue)
        {
            var attributesToModify = new Dictionary<string, string>();

            // An empty set writes nothing, so the chart keeps its previous levels.
            if (!optionValue.Levels.Any())
            {
                return attributesToModify;
            }

            var levelsConcatenated = new StringBuilder();
            int selectedLevelsMask = 0;

            foreach (var fibonacciLevel in optionValue.Levels)
            {
                // Invariant culture keeps the decimal point as '.', which the reader parses back
                // with the same culture.
                levelsConcatenated.Append(fibonacciLevel.ToString(CultureInfo.InvariantCulture) + FibonacciLevelsFdsChartDelimiter);
                // Every written level is selected. For example, three levels give 1, 3, and then 7
                // (binary 111). Past 31 levels the shift overflows the int.
                selectedLevelsMask = (selectedLevelsMask << 1) + 1;
            }

            attributesToModify.Add(_fibonacciLevelsCollectionAttributeName, levelsConcatenated.ToString());
            // The "D" format writes the mask as plain decimal digits, which int.TryParse reads
            // back on load.
            attributesToModify.Add(_fibonacciLevelsSelectedAttributeName, selectedLevelsMask.ToString("D"));

            return attributesToModify;
        }

        /// <summary>
        /// Gets the list of fds chart attributes that are used for the configuration option
        /// </summary>
        public override IEnumerable<string> GetMappedAttributeList()
        {
            return new List<string> { _fibonacciLevelsCollectionAttributeName, _fibonacciLevelsSelectedAttributeName };
        }
    }
}
