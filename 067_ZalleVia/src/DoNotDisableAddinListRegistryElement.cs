#region Using Directives

using System;

using Microsoft.Win32;

using BelreVo.COIWidgets.CoiHook;
using BelreVo.Utilities.Atlas;

#endregion

namespace ZalleVia
{
    /// <summary>
    /// Represents a DoNotDisableAddinList setting on the registry
    /// </summary>
    public class DoNotDisableAddinListRegistryElement : SettingElementViewModel<DoNotDisableAddinList>
    {
        public string RegistryPath { get; private set; }

        /// <summary>
        /// Creates a new instance of the DoNotDisableAddinListRegistryElement
        /// </summary>
        /// <param name="content">The user friendly content descibing the setting</param>
        /// <param name="registryPath">The path in the registry to the setting</param>
        /// <param name="settingName">The name of the setting.  This is used as the ID of the element and the registry value name</param>
        /// <param name="defaultValue">The default value for the setting</param>
        /// <param name="events">A set of events for the element</param>
        public DoNotDisableAddinListRegistryElement(string content, string registryPath, string settingName, DoNotDisableAddinList defaultValue, SettingEvents events)
            : base(content, settingName, defaultValue, events, null, true)
        {
            RegistryPath = registryPath;
        }

        /// <summary>
        /// A missing key or value gives DefaultValue. The stored value is unboxed straight to the
        /// enum, so anything stored that is not a DWORD makes the cast throw, which is logged, and
        /// the default is used.
        /// </summary>
        protected override DoNotDisableAddinList initializeSettingImpl()
        {
            try
            {
                using (RegistryKey rootKey = Registry.CurrentUser.OpenSubKey(RegistryPath))
                {
                    if (rootKey != null)
                    {
                        object settingValue = rootKey.GetValue(SettingName);
                        if (settingValue != null)
                        {
                            return (DoNotDisableAddinList)settingValue;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Log.Error(ex);
            }
            return DefaultValue;
        }

        /// <summary>
        /// Only values that differ from the default are stored. Going back to the default deletes
        /// the value, and the key is created only when there is something that is not the default
        /// to write.
        /// </summary>
        protected override bool persistSettingImpl()
        {
            try
            {
                using (RegistryKey rootKey = Registry.CurrentUser.OpenSubKey(RegistryPath, true))
                {
                    if (rootKey != null)
                    {
                        // Enum values are written as DWORD ints so that initializeSettingImpl can
                        // cast them back.
                        if (!CurrentValue.Equals(DefaultValue))
                        {
                            rootKey.SetValue(SettingName, (int)CurrentValue);
                        }
                        else if (rootKey.GetValue(SettingName) != null)
                        {
                            rootKey.DeleteValue(SettingName);
                        }
                    }
                    else if (!CurrentValue.Equals(DefaultValue))
                    {
                        using (RegistryKey newSubKey = Registry.CurrentUser.CreateSubKey(RegistryPath))
                        {
                            newSubKey.SetValue(SettingName, (int)CurrentValue);
                        }
                    }
                    return true;
                }
            }
            catch (Exception ex)
            {
                Log.Error(ex);
            }
            // false is returned only when an exception was thrown. A missing key with the default
            // value still counts as success.
            return false;
        }
    }
}
