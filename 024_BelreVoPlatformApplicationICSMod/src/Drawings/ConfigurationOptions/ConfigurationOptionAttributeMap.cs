using System;
using System.Collections.Generic;
using System.Linq;
using BelreVo.Platform.Application.ICS.Core;

namespace BelreVo.Platform.Application.ICS.Model.Drawings.ConfigurationOptions
{
    /// <summary>
    /// This class encapsulate the logic to map attributes to/from <see cref="ConfigurationOption"/>s.
    /// This class is abstract, and it's intended that a custom derived class be used for every type of configuration.
    /// and overload two abstract methods <see cref="GetAttributeKeyValueCore"/> and <see cref="GetConfigurationOptionCore"/>
    /// to implement a custom logic to project attribute only to a growing set of options/applicable to tools.
    /// </summary>
    /// <remarks>
    /// As more and more drawing tools are added, most ConfigrationOptions will apply only to a minority of drawing tools.
    /// However, we never know what kind of attributes or constraints a generic drawing tool will have in next development cycle.
    /// Instead of forcing all tools to come up with a common "standard configuration" options,
    /// let us just create a an attribute cache of all the attributes and save/read whenver we have to, and only map the subset of attributes that we need to handle.
    /// </remarks>
    public abstract class ConfigurationOptionAttributeMap
    {
        /// <summary>
        /// Converts the <paramref name="configOption"/> into a dictionary of attribute name/key -> attribute value pairs.
        /// </summary>
        /// <param name="configOption">The configuration option to convert.</param>
        /// <returns>The dictionary of key/values representing the option.</returns>
        protected abstract System.Collections.Generic.IDictionary<string,string> GetAttributeKeyValueCore(ConfigurationOption configOption);


        /// <summary>
        /// Given a list of key value pair, which reflects attribute name/key -> attribute value pairs stored in an creation attribute section of a figure
        /// Calculate what should be the corresponding <see cref="ConfigurationOption"/> the attributes imply. Returns null if not applicable.
        /// </summary>
        /// <param name="attributeKeyValues">List of key values of current attribute cache </param>
        /// <param name="currentOptionValue">A value indicating what is the current effective value of the config option, which may or may not be effected by the attributes</param>
        /// <returns>An config option translated from attributes. Null if does not apply.</returns>
        protected abstract ConfigurationOption GetConfigurationOptionCore(IDictionary<string, string> attributeKeyValues, object currentOptionValue);

        /// <summary>
        /// Get a list of managed attributes. If a figure attribute has one of the attribute as key name, the attribute will be handled by the <see cref="ConfigurationOption"/> subclass.
        /// otherwise, it will be manipulated outside the generic automation and kept as is.
        /// </summary>
        public abstract IEnumerable<string> GetMappedAttributeList();
       
        /// <summary>
        /// Gets the default configuration option
        /// </summary>
        public ConfigurationOption DefaultOption
        {
            get
            {
                return _defaultOption;
            }
            set
            {
                System.Diagnostics.Contracts.Contract.Requires(value != null);
                _defaultOption = value;
            }
        }

        /// <summary>
        /// Gets the descriptor
        /// </summary>
        public ConfigurationOptionDescriptor Descriptor
        {
            get
            {
                return _descriptor;
            }
        }

        /// <summary>
        /// Gets the classification descriptor
        /// </summary>
        public ConfigurationOptionClassificationDescriptor ClassificationDescriptor
        {
            get
            {
                return _classificationDescriptor;
            }
        }

        /// <summary>
        /// Gets the config value type
        /// </summary>
        public ConfigurationOptionType OptionValueType { get { return Descriptor.OptionType; } }
        
        /// <summary>
        /// Gets a dictionary of key value representing attribute represenation of the <paramref name="configOption" />
        /// The attributes must not otherwise overlap with the available mapping.
        /// </summary>
        /// <param name="configOption">>The configuration option object</param>
        /// <returns>The dictionary of key/values representing the option. An empty collection is accepted.</returns>
        public System.Collections.Generic.IDictionary<string,string> GetAttributeKeyValue(ConfigurationOption configOption)
        {
            System.Diagnostics.Contracts.Contract.Requires(configOption != null);
            return GetAttributeKeyValueCore(configOption);
        }

        /// <summary>
        /// Gets the configuration option based on the class abstraction. 
        /// </summary>
        /// <param name="attributeKeyValues">The dictionary of key/values describing the current attribute value. A dictionary may contain arbitrary attribute but a specific attribute map class should only be interested in a fix set of attributes(<see cref="GetMappedAttributeList"/>)</param>
        /// <param name="currentOptionValue">The current effective value of the option. If argument is null, the default option value will be used instead.</param>
        /// <returns>The configuration option described by the manipulatable attributes; null if no manipulable attribute key exists in dictionary </returns>
        public ConfigurationOption GetConfigurationOption(IDictionary<string, string> attributeKeyValues, object currentOptionValue)
        {
            // The dictionary is changed in place. After this call, the names this map handles are
            // removed from it, whatever the result.
            System.Diagnostics.Contracts.Contract.Requires(attributeKeyValues != null);

            // The core runs before anything is removed, so it still sees its own keys.
            var retVal = GetConfigurationOptionCore(attributeKeyValues, currentOptionValue);

            // Keys are removed even when the result is null, so the next map in a chain sees only
            // what is left.
            foreach (var item in GetMappedAttributeList())
            {
                attributeKeyValues.Remove(item);
            }

            return retVal;
        }

        /// <summary>
        /// Sets the service provider for the config option.
        /// </summary>
        /// <param name="serviceProvider">The service provider.</param>
        public virtual void SetServiceProvider(IServiceProvider serviceProvider)
        {
            System.Diagnostics.Contracts.Contract.Requires(serviceProvider != null);
            this._serviceProvider = serviceProvider;
        }

        /// <summary>
        /// The descriptor is taken from the default option, so every option this map creates shares
        /// that descriptor.
        /// </summary>
        protected ConfigurationOptionAttributeMap(ConfigurationOption defaultOption, ConfigurationOptionClassificationDescriptor classificationDescriptor)
        {
            System.Diagnostics.Contracts.Contract.Requires(defaultOption != null);
            System.Diagnostics.Contracts.Contract.Requires(classificationDescriptor != null);
            // The default value must not be null, because the generic subclass falls back to it
            // when no current value is given.
            System.Diagnostics.Contracts.Contract.Requires(defaultOption.Value != null);

            this._descriptor = defaultOption.Descriptor;
            this._classificationDescriptor = classificationDescriptor;
            this._defaultOption = defaultOption;
        }

        #region Fields

        private ConfigurationOption _defaultOption;
        private readonly ConfigurationOptionDescriptor _descriptor;
        private readonly ConfigurationOptionClassificationDescriptor _classificationDescriptor;
        #endregion Fields

        #region Service Provider

        /// <summary>
        /// Tthe service provider
        /// </summary>
        protected IServiceProvider _serviceProvider;
        #endregion Service Provider
    }

    /// <summary>
    /// Typed base class. Subclasses work with T, and the sealed overrides convert from the untyped
    /// API.
    /// </summary>
    public abstract class ConfigurationOptionAttributeMap<T> : ConfigurationOptionAttributeMap
    {
        /// <summary>
        /// Gets the attribute key values when the value is changed
        /// </summary>
        /// <param name="optionValue">The new option value.</param>
        /// <returns></returns>
        protected abstract IDictionary<string, string> GetAttributeKeyValueFromValueCore(T optionValue);

        /// <summary>
        /// Gets the configuration option core logic.
        /// </summary>
        protected abstract ConfigurationOption<T> GetConfigurationOptionCore(
            IDictionary<string, string> attributeKeyValues,
            T currentOptionValue);

        /// <summary>
        /// Get the value of the default option
        /// </summary>
        public T DefaultValue
        {
            get
            {
                return DefaultOption.Value;
            }
        }
        
        /// <summary>
        /// Get the default configuration option
        /// </summary>
        public new ConfigurationOption<T> DefaultOption
        {
            get
            {
                // This cast assumes the setter was never given an option of another type. A wrong
                // type throws InvalidCastException here.
                return (ConfigurationOption<T>)base.DefaultOption;
            }
        }
        
        /// <summary>
        /// Gets the list of attribute key values
        /// </summary>
        /// <param name="optionValue">The configuration option value to map attribute key values from value</param>
        public IDictionary<string, string> GetAttributeKeyValueFromValue(T optionValue)
        {
            // A T that is null is rejected; value types always pass this check.
            System.Diagnostics.Contracts.Contract.Requires(!object.ReferenceEquals(optionValue, null));

            return GetAttributeKeyValueFromValueCore(optionValue);
        }

        /// <summary>
        /// Gets the configuration option based on the class abstraction.
        /// </summary>
        /// <param name="attributeKeyValues">The dictionary of key/values describing the current attribute value. A dictionary may contain arbitrary attribute but a specific attribute map class should only be interested in a fix set of attributes(<see cref="GetMappedAttributeList"/>)</param>
        /// <param name="currentOptionValue">The current effective value of the option.</param>
        /// <returns>The configuration option described by the manipulatable attributes; null if no manipulable attribute key exists in dictionary </returns>
        public ConfigurationOption<T> GetConfigurationOption(
            IDictionary<string, string> attributeKeyValues,
            T currentOptionValue)
        {
            System.Diagnostics.Contracts.Contract.Requires(attributeKeyValues != null);

            return GetConfigurationOptionCore(attributeKeyValues, currentOptionValue);
        }

       
        /// <summary>
        /// Intializes a new instance of the <see cref="T:BelreVo.Platform.Application.ICS.Model.Drawings.ConfigurationOptions.ConfigurationOptionAttributeMap`1" /> class.
        /// </summary>
        /// <param name="defaultOption">The default option.</param>
        /// <param name="classificationDescriptor">The classification descriptor.</param>
        protected ConfigurationOptionAttributeMap(ConfigurationOption<T> defaultOption, ConfigurationOptionClassificationDescriptor classificationDescriptor)
            :base(defaultOption, classificationDescriptor)
        { }

        /// <summary>
        /// Concrete handling for converting the <paramref name="configOption"/> to a list of key values
        /// </summary>
        protected sealed override System.Collections.Generic.IDictionary<string, string> GetAttributeKeyValueCore(ConfigurationOption configOption)
        {
            // Throws if the option does not carry a value of type T.
            var customOptValue = ConfigurationOption.TranslateOptionOrThrow<T>(configOption);

            return GetAttributeKeyValueFromValue(customOptValue.Value);
        }
                
        /// <summary>
        /// Concrete handling for converting the list of attribute key values to a configuration option using the concrete logic of projecting attributes into <paramref name="T"/>
        /// See <see cref="GetConfigurationOptionCore"/>
        /// </summary>
        /// <param name="attributeKeyValues">List of key values of current attribute cache </param>
        /// <param name="currentOptionValue">A value indicating what is the current effective value of the config option, which may or may not be effected by the attributes</param>
        /// <returns></returns>
        protected sealed override ConfigurationOption GetConfigurationOptionCore(System.Collections.Generic.IDictionary<string, string> attributeKeyValues, object currentOptionValue)
        {
            // A null current value falls back to the default. A value of any other type throws
            // InvalidOperationException.
            var options = ConvertValueOrThrow<T>(currentOptionValue ?? this.DefaultValue);

            return GetConfigurationOption(attributeKeyValues, options);
        }

        /// <summary>
        /// Converts (cast) the value <param name="value"/> into another type <param name="TResult"/>
        /// </summary>
        /// <exception cref="InvalidOperationException">
        /// The system failed to convert the value.
        /// </exception>
        private static TResult ConvertValueOrThrow<TResult>(Object value)
        {
            // A null value fails the is check, so a null default reaching this point throws as
            // well.
            if (value is TResult)
            {
                return (TResult)value;
            }
            else
            {
                throw new InvalidOperationException(
                    string.Format(
                        "Could not convert generic value '{0}' to specific value of type '{1}'",
                        value,
                        typeof(TResult)));
            }
        }
    }
}
