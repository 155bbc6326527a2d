/*
 * Lets a DataPointComponent option claim one attribute name without reading or writing a value
 * through it. Reading removes that name from the given dictionary and reports no option. Writing
 * produces an empty dictionary, so attribute values for the component are consumed but never
 * turned into one.
 */
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using BelreVo.Platform.Application.ICS.Model.Drawings.ConfigurationOptions;

namespace BelreVo.Platform.Application.ICS.Model.Drawings
{
    public class DataPointComponentAttributeMap : ConfigurationOptionAttributeMap<DataPointComponent>
    {
        /// <summary>
        /// The option's default is <paramref name="defaultValue"/> under <paramref name="descriptor"/>;
        /// <paramref name="pointComponentAttributeName"/> is the one attribute the map claims.
        /// </summary>
        public DataPointComponentAttributeMap(
            string pointComponentAttributeName,
            ConfigurationOptionDescriptor descriptor,
            ConfigurationOptionClassificationDescriptor classificationDescriptor,
            DataPointComponent defaultValue)
            : base(new ConfigurationOption<DataPointComponent>(descriptor, defaultValue), classificationDescriptor)
        {
            Contract.Requires(pointComponentAttributeName != null);
            _pointComponentAttributeName = pointComponentAttributeName;
        }

        /// <summary>
        /// Removes the claimed names from the caller's dictionary, so later handling of the same
        /// dictionary no longer sees them, then returns null.
        /// </summary>
        protected override ConfigurationOption<DataPointComponent> GetConfigurationOptionCore(IDictionary<string, string> attributeKeyValues, DataPointComponent currentOptionValue)
        {
            foreach (var attribute in GetMappedAttributeList())
            {
                attributeKeyValues.Remove(attribute);
            }

            return null;
        }

        protected override IDictionary<string, string> GetAttributeKeyValueFromValueCore(DataPointComponent pointComponent)
        {
            return new Dictionary<string, string>();
        }

        public override IEnumerable<string> GetMappedAttributeList()
        {
            // Returns a new one-item list on each call, holding the name given to the constructor.
            return new List<string> { _pointComponentAttributeName };
        }

        private readonly string _pointComponentAttributeName;
    }
}
