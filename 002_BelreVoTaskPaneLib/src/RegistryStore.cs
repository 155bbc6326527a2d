using System;
using System.Runtime.InteropServices;
using BelreVo.Interop.FDSSettingsDLL;
using Newtonsoft.Json;

namespace BelreVo.TaskPane.Lib
{
    /// <summary>
    /// A store of settings, which reads an object back as its type.
    /// </summary>
    public abstract class SettingStore
    {
        /// <summary>
        /// The object of type T kept under name; null (default) when there is none.
        /// </summary>
        public T ReadObject<T>(string name, params JsonConverter[] jsonConverters)
        {
            return (T)ReadStoredObject<T>(name, jsonConverters);
        }

        protected abstract object ReadStoredObject<T>(string name, JsonConverter[] jsonConverters);

        /// <summary>
        /// The text kept under name; null when there is none.
        /// </summary>
        public abstract string ReadString(string name);
    }

    /// <summary>
    /// Store the sidebar's settings in the registry (HKCU\Software\BelreVo\Sidebar\Settings),
    /// through the settings store of FDSSettingsDLL. Objects are kept as JSON strings.
    /// </summary>
    public class RegistryStore : SettingStore
    {
        /// <summary>
        /// Where the popped-out panes keep their state, below the application's path.
        /// </summary>
        public const string PoppableSubPath = @"\PopState";

        protected string BasePath => @"Sidebar\Settings";

        /// <summary>
        /// The path that reads and writes go to.
        /// </summary>
        public virtual string RegistryPath => BasePath;

        /// <summary>
        /// Opens the settings store at path for writing (the current user's section).
        /// </summary>
        public static void OpenForWrite(FDSSettingsClass settings, string path)
        {
            settings.open(path, (int)FDSSettingsConstants.FDS_RA, (int)FDSSettingsConstants.FDS_RW);
        }

        /// <summary>
        /// The value at the base path, or null when there is none.
        /// </summary>
        public override string ReadString(string name)
        {
            try
            {
                return ReadString(name, BasePath);
            }
            catch (Exception exception)
            {
                throw new SettingsException(name, SettingsException.Operation.Read, exception);
            }
        }

        protected string ReadString(string name, string path)
        {
            var settings = new FDSSettingsClass();
            try
            {
                settings.open(path, (int)FDSSettingsConstants.FDS_RA, (int)FDSSettingsConstants.FDS_MP);
                string value;
                settings.getStringValue(name, out value, (int)eExpandType.XPT_None);
                return value;
            }
            catch (COMException)
            {
                // No such setting.
                return null;
            }
            finally
            {
                settings.close();
            }
        }

        public void WriteString(string name, string value)
        {
            WriteString(name, value, RegistryPath);
        }

        private static void WriteString(string name, string value, string path)
        {
            var settings = new FDSSettingsClass();
            try
            {
                OpenForWrite(settings, path);
                settings.setStringValue(name, value);
            }
            catch (Exception exception)
            {
                throw new SettingsException(name, SettingsException.Operation.Write, exception);
            }
            finally
            {
                settings.close();
            }
        }

        /// <summary>
        /// The object of type T kept under name, or null when there is none or it can't be read.
        /// </summary>
        public new virtual object ReadObject<T>(string name, params JsonConverter[] jsonConverters)
        {
            return ReadObjectImpl<T>(name, RegistryPath, jsonConverters);
        }

        protected override object ReadStoredObject<T>(string name, JsonConverter[] jsonConverters)
        {
            return ReadObject<T>(name, jsonConverters);
        }

        /// <summary>
        /// As ReadObject, from RegistryPath + subPath.
        /// </summary>
        public virtual object ReadObject<T>(string name, string subPath, params JsonConverter[] jsonConverters)
        {
            return ReadObjectImpl<T>(name, RegistryPath + subPath, jsonConverters);
        }

        protected object ReadObjectImpl<T>(string name, string path, params JsonConverter[] jsonConverters)
        {
            var json = ReadString(name, path);
            if (string.IsNullOrEmpty(json))
                return null;
            try
            {
                return JsonConvert.DeserializeObject<T>(json, jsonConverters);
            }
            catch (JsonException exception)
            {
                TPLogger.Warn("Unreadable setting " + path + @"\" + name, exception);
                return null;
            }
        }

        /// <summary>
        /// Keeps value as JSON under name, in RegistryPath + subPath.
        /// </summary>
        public void WriteObject(string name, object value, string subPath, params JsonConverter[] jsonConverters)
        {
            WriteString(name, JsonConvert.SerializeObject(value, jsonConverters), RegistryPath + subPath);
        }
    }

    /// <summary>
    /// A setting could not be read or written.
    /// </summary>
    public class SettingsException : Exception
    {
        public enum Operation
        {
            Read,
            Write
        }

        public SettingsException(string name, Operation operation, Exception innerException)
            : base("Could not " + operation.ToString().ToLowerInvariant() + " the setting " + name, innerException)
        {
            Name = name;
        }

        public string Name { get; }
    }
}
