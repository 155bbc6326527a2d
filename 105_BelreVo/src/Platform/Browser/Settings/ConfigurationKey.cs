namespace Belrevo.Platform.Browser.Settings {
    using System;

    /// <summary>
    /// An object representing a configuration key.
    /// </summary>
    public abstract class ConfigurationKey {
        public string Name { get; private set; }

        /// <summary>
        /// Name is the lookup key in app state, so it must match the app state key exactly,
        /// including case as the dictionary compares it.
        /// </summary>
        protected ConfigurationKey(string Name) {
            this.Name = Name;
        }

        /// <summary>
        /// Attempts to convert a configuration value into the proper type for the key the value is associated with.
        /// </summary>
        /// <param name="value"></param>
        /// <returns>The converted value</returns>
        public abstract object ConvertValue(object value);
    }

    /// <summary>
    /// A <see cref="ConfigurationKey"/> that expects a boolean value.
    /// </summary>
    public class BoolKey : ConfigurationKey {
        public BoolKey(string Name) : base(Name) { }

        /// <summary>
        /// Convert.ToBoolean turns null into false and parses "True"/"false" strings; other strings
        /// throw FormatException, which the key manager catches and logs.
        /// </summary>
        public override object ConvertValue(object value) {
            return Convert.ToBoolean(value);
        }
    }

    /// <summary>
    /// A <see cref="ConfigurationKey"/> that accepts any object.
    /// </summary>
    public class ObjectKey : ConfigurationKey {
        public ObjectKey(string Name) : base(Name) { }

        public override object ConvertValue(object value) {
            return value;
        }
    }

    /// <summary>
    /// A <see cref="ConfigurationKey"/> that expects a string value.
    /// </summary>
    public class StringKey : ConfigurationKey {
        public StringKey(string Name) : base(Name) { }

        /// <summary>
        /// Convert.ToString turns null into an empty string, not null.
        /// </summary>
        public override object ConvertValue(object value) {
            return Convert.ToString(value);
        }
    }
}
