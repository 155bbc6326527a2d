/*
 * Converts between an ExtendLineDirection option value and three fds chart boolean attributes
 * (extend left, extend right, extend both), in both directions. Writing a value always produces
 * all three attributes, with at most one set to true. Reading parses whichever of the three are
 * present and picks a direction by priority: Both, then Right, then Left. It falls to None only
 * when the attribute matching the current direction is explicitly false, and otherwise keeps the
 * current value. The constructor fills a direction-to-attribute-names table that is read only when
 * listing the mapped attributes.
 */
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using BelreVo.Platform.Application.ICS.Model.Drawings.ConfigurationOptions;
using BelreVo.Platform.Application.ICS.Utilities;

namespace BelreVo.Platform.Application.ICS.Model.Drawings
{
    /// <summary>
    /// Maps a fds chart attribute value to an configuration options
    /// </summary>
    public sealed class ExtendLineDirectionAttributeMap : ConfigurationOptionAttributeMap<ExtendLineDirection>
    {
        /// <summary>
        /// The Fdschart attribute name for extend left
        /// </summary>
        public const string ExtendLeft = "ExtendLineLeftOrDown";

        /// <summary>
        /// The Fdschart attribute name for extend right
        /// </summary>
        public const string ExtendRight = "ExtendLineRightOrUp";

        /// <summary>
        /// The Fdschart attribute name for extend both left and right
        /// </summary>
        public const string ExtendBoth = "ExtendLine";

        /// <summary>
        /// Filled once by the constructor and never changed afterwards; only GetMappedAttributeList
        /// reads it.
        /// </summary>
        private readonly Dictionary<ExtendLineDirection, IEnumerable<string>> _attributeMapping = new Dictionary<ExtendLineDirection, IEnumerable<string>>();

        /// <summary>
        /// Initializes a new instance of the <see cref="ExtendLineDirectionAttributeMap"/> class.
        /// </summary>
        /// <param name="descriptor">The descriptor for this configuration map</param>
        /// <param name="classificationDescriptor">The classification descriptor for this configuration map</param>
        /// <param name="defaultValue">The default value. Defaults to Both</param>
        public ExtendLineDirectionAttributeMap(
            ConfigurationOptionDescriptor descriptor,
            ConfigurationOptionClassificationDescriptor classificationDescriptor,
            ExtendLineDirection defaultValue = ExtendLineDirection.Both)
            : base(new ConfigurationOption<ExtendLineDirection>(descriptor, defaultValue), classificationDescriptor)
        {
            // Each direction maps to a one-element set; Left, Right and Both use their own
            // attribute name constants.
            var attributeMap = new Dictionary<ExtendLineDirection, IEnumerable<string>>
            {
                { ExtendLineDirection.None, new HashSet<string> { string.Empty } },
                { ExtendLineDirection.Left, new HashSet<string> { ExtendLeft } },
                { ExtendLineDirection.Right, new HashSet<string> { ExtendRight } },
                { ExtendLineDirection.Both, new HashSet<string> { ExtendBoth } }
            };

            // Must run only once per instance, because Dictionary.Add throws on a key that is
            // already present.
            SetAttributeKeyValueCollection(attributeMap);
        }

        private void SetAttributeKeyValueCollection(IEnumerable<KeyValuePair<ExtendLineDirection, IEnumerable<string>>> attributeMap)
        {
            foreach (var map in attributeMap)
            {
                // ToList copies each set, so later changes to the caller's collections do not
                // reach the stored mapping.
                _attributeMapping.Add(map.Key, map.Value.ToList());
            }
        }

        /// <summary>
        /// Gets the attribute key values that need to be updated for the specified configuration option
        /// </summary>
        /// <param name="optionValue">The option value to map to attribute values</param>
        protected override IDictionary<string, string> GetAttributeKeyValueFromValueCore(ExtendLineDirection optionValue)
        {
            var attributesToModify = new Dictionary<string, string>();

            // All three flags start as False, so None, or any value not matched below, writes
            // every attribute as false.
            var shouldExtendLeft = FdsChartConstants.False;
            var shouldExtendRight = FdsChartConstants.False;
            var shouldExtendBoth = FdsChartConstants.False;
            if (optionValue == ExtendLineDirection.Left)
            {
                shouldExtendLeft = FdsChartConstants.True;
            }
            else if (optionValue == ExtendLineDirection.Right)
            {
                shouldExtendRight = FdsChartConstants.True;
            }
            else if (optionValue == ExtendLineDirection.Both)
            {
                shouldExtendBoth = FdsChartConstants.True;
            }

            // All three keys are written on every call, so switching from Left to Right also
            // clears the previously true left flag.
            attributesToModify.Add(ExtendLeft, shouldExtendLeft);
            attributesToModify.Add(ExtendRight, shouldExtendRight);
            attributesToModify.Add(ExtendBoth, shouldExtendBoth);

            return attributesToModify;
        }

        /// <summary>
        /// Retrieve a ConfigurationOption object of type represented by this class from a dictionary
        /// of fds chart attribute key values
        /// </summary>
        /// <param name="attributeKeyValues">The dictionary of fds chart attribute key values</param>
        /// <param name="currentOptionValue"></param>
        protected override ConfigurationOption<ExtendLineDirection> GetConfigurationOptionCore(IDictionary<string, string> attributeKeyValues, ExtendLineDirection currentOptionValue)
        {
            Contract.Requires(attributeKeyValues != null);

            // Holds only the attributes that were actually present in the input, keyed by name,
            // with their parsed boolean value.
            var attributesFoundWithValue = new Dictionary<string, bool>();
            // The call order does not change the result because each call writes only its own key;
            // the if chain below sets the priority.
            TrySetValueForExtendDirection(attributeKeyValues, attributesFoundWithValue, ExtendBoth);
            TrySetValueForExtendDirection(attributeKeyValues, attributesFoundWithValue, ExtendLeft);
            TrySetValueForExtendDirection(attributeKeyValues, attributesFoundWithValue, ExtendRight);

            ConfigurationOption<ExtendLineDirection> resultingConfigurationOption;
            // None of the three attributes is present, so the input says nothing about direction
            // and the current value is kept.
            if (attributesFoundWithValue.Count == 0)
            {
                resultingConfigurationOption = new ConfigurationOption<ExtendLineDirection>(Descriptor, currentOptionValue);
            }
            else if (attributesFoundWithValue.ContainsKey(ExtendBoth) && attributesFoundWithValue[ExtendBoth])
            {
                // When several flags are true, Both wins over Right, and Right wins over Left; for
                // example, ExtendLineLeftOrDown=true together with ExtendLine=true yields Both.
                resultingConfigurationOption = new ConfigurationOption<ExtendLineDirection>(Descriptor, ExtendLineDirection.Both);
            }
            else if (attributesFoundWithValue.ContainsKey(ExtendRight) && attributesFoundWithValue[ExtendRight])
            {
                resultingConfigurationOption = new ConfigurationOption<ExtendLineDirection>(Descriptor, ExtendLineDirection.Right);
            }
            else if (attributesFoundWithValue.ContainsKey(ExtendLeft) && attributesFoundWithValue[ExtendLeft])
            {
                resultingConfigurationOption = new ConfigurationOption<ExtendLineDirection>(Descriptor, ExtendLineDirection.Left);
            }
            else if (attributesFoundWithValue.ContainsKey(ExtendBoth) && attributesFoundWithValue[ExtendBoth] == false && currentOptionValue == ExtendLineDirection.Both)
            {
                // A false flag means None only when it belongs to the current direction; for
                // example, current Right with ExtendLineRightOrUp=false gives None.
                resultingConfigurationOption = new ConfigurationOption<ExtendLineDirection>(Descriptor, ExtendLineDirection.None);
            }
            else if (attributesFoundWithValue.ContainsKey(ExtendRight) && attributesFoundWithValue[ExtendRight] == false && currentOptionValue == ExtendLineDirection.Right)
            {
                resultingConfigurationOption = new ConfigurationOption<ExtendLineDirection>(Descriptor, ExtendLineDirection.None);
            }
            else if (attributesFoundWithValue.ContainsKey(ExtendLeft) && attributesFoundWithValue[ExtendLeft] == false && currentOptionValue == ExtendLineDirection.Left)
            {
                resultingConfigurationOption = new ConfigurationOption<ExtendLineDirection>(Descriptor, ExtendLineDirection.None);
            }
            else
            {
                // Reached when only false flags unrelated to the current direction are present;
                // for example, current Left with only ExtendLine=false keeps Left.
                resultingConfigurationOption = new ConfigurationOption<ExtendLineDirection>(Descriptor, currentOptionValue);
            }

            return resultingConfigurationOption;
        }

        private static void TrySetValueForExtendDirection(IDictionary<string, string> attributeKeyValues, Dictionary<string, bool> attributesFoundWithValue, string extendDirectionKey)
        {
            var attributeValue = string.Empty;
            if (attributeKeyValues.TryGetValue(extendDirectionKey, out attributeValue))
            {
                var extendValue = false;
                // extendValue starts as false and is passed by ref, so whatever
                // TryParseTemplateBool leaves in it is recorded; a key that is present is always
                // recorded.
                FdsChartUtilities.TryParseTemplateBool(attributeValue, ref extendValue);
                attributesFoundWithValue[extendDirectionKey] = extendValue;
            }
        }

        /// <summary>
        /// Gets the list of fds chart attributes that are used for the configuration option
        /// </summary>
        public override IEnumerable<string> GetMappedAttributeList()
        {
            // Flattens every name in the mapping and then appends ExtendBoth again, so ExtendLine
            // occurs twice in the returned sequence.
            return _attributeMapping.Values.SelectMany(x => x).Append(ExtendBoth);
        }
    }
}
