using System;
using System.Diagnostics.Contracts;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General.Drawings;
using Newtonsoft.Json;

namespace BelreVo.Platform.Application.ICS.Model.Drawings.ConfigurationOptions
{
    /// <summary>
    /// Identifying information for a configuration option.
    /// </summary>
    public sealed class ConfigurationOptionDescriptor : IEquatable<ConfigurationOptionDescriptor>
    {
        private readonly string _id;
        private readonly DrawingTools _toolType;
        private readonly ConfigurationOptionType _optionType;

        public string Id { get { return _id; } }

        [JsonConverter(typeof(EnumTypeDescriptionJsonConverter<DrawingTools>))]
        public DrawingTools ToolType { get { return _toolType; } }

        public ConfigurationOptionType OptionType { get { return _optionType; } }

        public ConfigurationOptionDescriptor(string id, DrawingTools toolType, ConfigurationOptionType optionType)
        {
            // Ids that are null, empty or whitespace are rejected; equality and hashing rely on Id
            // being set.
            Contract.Requires(!String.IsNullOrWhiteSpace(id));
            _id = id;
            _toolType = toolType;
            _optionType = optionType;
        }

        public override bool Equals(object obj)
        {
            if (obj == null)
            {
                return false;
            }

            if (ReferenceEquals(this, obj))
            {
                return true;
            }

            // An exact type match is required; as the class is sealed, this only excludes other
            // types.
            if (obj.GetType() != typeof(ConfigurationOptionDescriptor))
            {
                return false;
            }

            // obj is already known to be this exact type, so the cast never yields null.
            return Equals(obj as ConfigurationOptionDescriptor);
        }

        public override int GetHashCode()
        {
            var hash = 17;

            unchecked
            {
                // Multiply-add on prime 31 from seed 17; unchecked lets overflow wrap instead of
                // throwing. Id is non-null only if the Requires contract held at construction.
                hash = hash * 31 + Id.GetHashCode();
                hash = hash * 31 + ToolType.GetHashCode();
                hash = hash * 31 + OptionType.GetHashCode();
            }

            return hash;
        }

        public bool Equals(ConfigurationOptionDescriptor configDescriptor)
        {
            if (configDescriptor == null)
            {
                return false;
            }

            if (ReferenceEquals(this, configDescriptor))
            {
                return true;
            }

            // Note that for reference-type property values, the equality comparison calls the referent’s type-specific Equals implementation.
            return Id == configDescriptor.Id &&
                ToolType == configDescriptor.ToolType &&
                OptionType == configDescriptor.OptionType;
        }

        public static bool operator ==(ConfigurationOptionDescriptor l, ConfigurationOptionDescriptor r)
        {
            // Calls object.Equals(l, r), which handles null on either side before using the typed
            // Equals, so two nulls compare equal.
            return Equals(l, r);
        }

        public static bool operator !=(ConfigurationOptionDescriptor l, ConfigurationOptionDescriptor r)
        {
            return !(l == r);
        }
    }

    /// <summary>
    /// Value-holder for each option.
    /// </summary>
    public class ConfigurationOption<T> : ConfigurationOption
    {
        /// <summary>
        /// The value associated with the option.
        /// </summary>
        /// <remarks>Type information is not preserved when de/serialized as JSON.</remarks>
        public new T Value
        {
            get
            {
                // Value is stored as object, so a value set through the base type can make this
                // cast throw InvalidCastException.
                return (T)base.Value;
            }

            set
            {
                base.Value = value;
            }
        }

        /// <summary>
        /// Initializes the instance with the specified option information and a value of the specified type.
        /// </summary>
        /// <param name="descriptor">Identifying information for the configuration option being represented.</param>
        /// <param name="optionValue">Value associated with the option being represented.</param>
        public ConfigurationOption(ConfigurationOptionDescriptor descriptor, T optionValue) : base(descriptor, optionValue)
        {
        }

        /// <summary>
        /// Create a new option instance with the identifying information of this one but with the provided value.
        /// </summary>
        /// <param name="newOptionValue">A new value of the same type as this instance's value.</param>
        public ConfigurationOption<T> With(T newOptionValue)
        {
            // The descriptor is shared by reference, so the copy still matches this option.
            return new ConfigurationOption<T>(Descriptor, newOptionValue);
        }
    }

    /// <summary>
    /// Value-holder for each option; type of value is determined at runtime.
    /// </summary>
    public abstract class ConfigurationOption
    {
        private readonly ConfigurationOptionDescriptor _descriptor;

        public ConfigurationOptionDescriptor Descriptor { get { return _descriptor; } }

        public object Value { get; protected set; }

        /// <summary>
        /// The value type comes from the descriptor, not from the runtime type of Value.
        /// </summary>
        public ConfigurationOptionType ValueType { get { return Descriptor.OptionType; } }

        protected ConfigurationOption(ConfigurationOptionDescriptor descriptor, object optionValue)
        {
            Contract.Requires(descriptor != null);
            // Null is rejected, which also lets TranslateOptionOrThrow rely on a type test of
            // Value.
            Contract.Requires(optionValue != null);
            _descriptor = descriptor;
            Value = optionValue;
        }

        public static ConfigurationOption<TResult> TranslateOptionOrThrow<TResult>(ConfigurationOption option)
        {
            // A null Value fails this test, so the method throws rather than returning an option
            // with no value; a null option throws NullReferenceException here.
            if (!(option.Value is TResult))
            {
                throw new InvalidCastException(String.Format("Configuration option value of source type '{0}' failed to be converted into generic option value of destination type '{1}'.", option.Descriptor.OptionType, typeof(TResult)));
            }
            // The type test above guarantees this cast succeeds; the new option keeps the same
            // descriptor, so it still matches the source.
            var sourceValueAsWantedType = (TResult)option.Value;
            return new ConfigurationOption<TResult>(option.Descriptor, sourceValueAsWantedType);
        }
    }
}
