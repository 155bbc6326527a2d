/*
 * Keeps one typed setting as text in a registry store picked on each access by its store type.
 * Value parses the stored text with the subclass's Parse and falls back to DefaultValue when the
 * text is null, empty or does not parse. The setter formats with Format, writes, and raises
 * SettingChanged only when the value differs from the one read before.
 */
using System;
using System.Globalization;

namespace BelreVo.TaskPane.Lib
{
    /// <summary>
    /// One setting of the sidebar kept in the registry (the general store, or the application's
    /// own), as text. Reading gives the default while the store holds no readable value; writing a
    /// new value raises SettingChanged.
    /// </summary>
    public abstract class PersistSettingBase<T>
    {
        protected PersistSettingBase(string name, T defaultValue, SettingStoreType storeType)
        {
            Name = name;
            DefaultValue = defaultValue;
            StoreType = storeType;
        }

        public string Name { get; }
        public T DefaultValue { get; }
        public SettingStoreType StoreType { get; }

        public event EventHandler SettingChanged;

        /// <summary>
        /// Looked up on every access, so the setting follows whatever store Globals holds at that
        /// moment.
        /// </summary>
        private RegistryStore Store => StoreType == SettingStoreType.ApplicationSpecificRegistryStore
            ? Globals.ApplicationSpecificRegistry
            : Globals.GeneralRegistry;

        /// <summary>
        /// Whether the store holds a value of this setting.
        /// </summary>
        public bool ExistInStore => !string.IsNullOrEmpty(Store.ReadString(Name));

        public T Value
        {
            get
            {
                // A SettingsException from the store and a parse failure, such as "abc" for an
                // IntSetting, both end here.
                try
                {
                    var text = Store.ReadString(Name);
                    return string.IsNullOrEmpty(text) ? DefaultValue : Parse(text);
                }
                catch (Exception e)
                {
                    TPLogger.Warn("Unreadable setting " + Name, e);
                    return DefaultValue;
                }
            }
            set
            {
                // Read before writing, since Value reads the store; with nothing stored and a
                // default of true, setting true writes "True" and raises no event.
                var changed = !Equals(Value, value);
                // A failed write throws SettingsException before the event is raised.
                Store.WriteString(Name, Format(value));
                if (changed)
                    SettingChanged?.Invoke(this, EventArgs.Empty);
            }
        }

        protected abstract T Parse(string text);

        /// <summary>
        /// The invariant culture keeps numbers free of local separators, and enums come out as
        /// their names, which Parse reads back.
        /// </summary>
        protected virtual string Format(T value)
        {
            return Convert.ToString(value, CultureInfo.InvariantCulture);
        }
    }

    public class BoolSetting : PersistSettingBase<bool>
    {
        public BoolSetting(string name, bool defaultValue, SettingStoreType storeType = SettingStoreType.GeneralRegistryStore)
            : base(name, defaultValue, storeType)
        {
        }

        protected override bool Parse(string text) => bool.Parse(text);
    }

    public class IntSetting : PersistSettingBase<int>
    {
        public IntSetting(string name, int defaultValue, SettingStoreType storeType = SettingStoreType.GeneralRegistryStore)
            : base(name, defaultValue, storeType)
        {
        }

        protected override int Parse(string text) => int.Parse(text, CultureInfo.InvariantCulture);
    }

    public class StringSetting : PersistSettingBase<string>
    {
        public StringSetting(string name, string defaultValue, SettingStoreType storeType = SettingStoreType.GeneralRegistryStore)
            : base(name, defaultValue, storeType)
        {
        }

        /// <summary>
        /// Empty text reads as the default, so a StringSetting with a non-empty default cannot hold
        /// an empty string.
        /// </summary>
        protected override string Parse(string text) => text;
    }

    /// <summary>
    /// An enum setting, kept by its name.
    /// </summary>
    public class EnumSetting<T> : PersistSettingBase<T> where T : struct
    {
        public EnumSetting(string name, T defaultValue, SettingStoreType storeType = SettingStoreType.GeneralRegistryStore)
            : base(name, defaultValue, storeType)
        {
        }

        /// <summary>
        /// Case is ignored, so "EN" reads as en; a numeric text also parses, even to a value the
        /// enum does not name.
        /// </summary>
        protected override T Parse(string text) => (T)Enum.Parse(typeof(T), text, true);
    }
}
