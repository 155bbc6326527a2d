/*
 * Attribute map for a data-points-with-data-types option that has no attribute form. It writes an
 * empty attribute set, reports no mapped attributes and returns null from every read, so only the
 * default option built in the constructor ever carries a value.
 */
using System.Collections.Generic;
using System.Linq;
using BelreVo.Platform.Application.ICS.Model.Drawings.ConfigurationOptions;

namespace BelreVo.Platform.Application.ICS.Model.Drawings
{
    public class DataPointWithDataTypesAttributeMap : ConfigurationOptionAttributeMap<DataPointWithDataTypes>
    {
        /// <summary>
        /// The descriptor and default value are combined into the default option handed to the base
        /// class.
        /// </summary>
        public DataPointWithDataTypesAttributeMap(ConfigurationOptionDescriptor descriptor, ConfigurationOptionClassificationDescriptor classificationDescriptor,
            DataPointWithDataTypes defaultValue)
            : base(new ConfigurationOption<DataPointWithDataTypes>(descriptor, defaultValue), classificationDescriptor)
        {
        }

        protected override IDictionary<string, string> GetAttributeKeyValueFromValueCore(DataPointWithDataTypes optionValue)
        {
            return new Dictionary<string, string>();
        }

        protected override ConfigurationOption<DataPointWithDataTypes> GetConfigurationOptionCore(IDictionary<string, string> attributeKeyValues,
            DataPointWithDataTypes currentOptionValue)
        {
            return null;
        }

        public override IEnumerable<string> GetMappedAttributeList()
        {
            return Enumerable.Empty<string>();
        }
    }
}
