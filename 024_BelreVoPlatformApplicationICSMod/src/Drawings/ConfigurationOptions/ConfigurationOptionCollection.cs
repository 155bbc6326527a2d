using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace BelreVo.Platform.Application.ICS.Model.Drawings.ConfigurationOptions
{
    /// <summary>
    /// The collection of known options
    /// </summary>
    public class ConfigurationOptionCollection : IEnumerable<ConfigurationOption>
    {
        /// <summary>
        /// The dictionary of known options
        /// </summary>
        private readonly Dictionary<string, ConfigurationOption> _options;

        /// <summary>
        /// Initializes a new instance of the <see cref="ConfigurationOptionCollection" /> class.
        /// </summary>
        public ConfigurationOptionCollection()
            : this(Enumerable.Empty<ConfigurationOption>())
        {
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="ConfigurationOptionCollection" /> class.
        /// </summary>
        public ConfigurationOptionCollection(IEnumerable<ConfigurationOption> options)
        {
            System.Diagnostics.Contracts.Contract.Requires(options != null);

            // Throws ArgumentException if two options share an Id, and fails on a null Id.
            _options = options.ToDictionary(option => option.Descriptor.Id);
        }

        #region IEnumerable<ConfigrationOption> Members

        /// <summary>
        /// Add or update a configration option
        /// </summary>
        public void AddOrUpdate(ConfigurationOption option)
        {
            System.Diagnostics.Contracts.Contract.Requires(option != null);
            System.Diagnostics.Contracts.Contract.Requires(option.Descriptor != null);
            System.Diagnostics.Contracts.Contract.Requires(!string.IsNullOrEmpty(option.Descriptor.Id));
            
            // The indexer overwrites an existing option instead of throwing.
            _options[option.Descriptor.Id] = option;
        }

        /// <summary>
        /// Add a configuration option, if no option with same id is present
        /// </summary>
        public void AddIfMissing(ConfigurationOption option)
        {
            System.Diagnostics.Contracts.Contract.Requires(option != null);
            // The first option added wins. A later option with the same Id is ignored.
            if (_options.ContainsKey(option.Descriptor.Id))
            {
                return;
            }

            AddOrUpdate(option);
        }

        /// <summary>
        /// Gets the configuration option by id.
        /// </summary>
        /// <param name="optionId">The option identifier.</param>
        /// <returns></returns>
        public ConfigurationOption GetById(string optionId)
        {
            System.Diagnostics.Contracts.Contract.Requires(optionId != null);
            ConfigurationOption option;
            // Returns null when the Id is unknown.
            _options.TryGetValue(optionId, out option);

            return option;
        }

        /// <summary>
        /// Returns an enumerator that iterates through the collection.
        /// </summary>
        public IEnumerator<ConfigurationOption> GetEnumerator()
        {
            // The order follows the dictionary and is not guaranteed. Changing the collection
            // while enumerating it throws.
            return _options.Values.GetEnumerator();
        }

        #endregion IEnumerable<ConfigrationOption> Members

        #region IEnumerable Members

        IEnumerator IEnumerable.GetEnumerator()
        {
            return this.GetEnumerator();
        }

        #endregion IEnumerable Members
    }
}
