using Newtonsoft.Json;

namespace BelreVo.TaskPane.Lib
{
    /// <summary>
    /// Store something in the registry (excel specific)
    /// </summary>
    public class AppSpecificRegStore : RegistryStore
    {
        /// <summary>
        /// What is the root path for Registry values? Every poor soul uses different security levels, so be 
        /// sure to override this property when inheriting
        /// </summary>
        public override string RegistryPath => Globals.OfficeAppInfo != null && !string.IsNullOrEmpty(Globals.OfficeAppInfo.ShortName)
            ? @"Sidebar\Settings\" + Globals.OfficeAppInfo.ShortName
            : BasePath;

        /// <summary>
        /// Read a string from the registry. Try the app subpath first, then fall back to the default path.
        /// </summary>
        public override string ReadString(string name)
        {
            try
            {
                // An empty value counts as missing and falls back to the base path. A failure on
                // either path is wrapped in a SettingsException carrying the name.
                string value = ReadString(name, RegistryPath);
                return string.IsNullOrEmpty(value) ? base.ReadString(name) : value;
            }
            catch (System.Exception exception)
            {
                throw new SettingsException(name, SettingsException.Operation.Read, exception);
            }
        }

        /// <summary>
        /// Read an object from the registry. Try the app subpath first, then fall back to the default path.
        /// </summary>
        public override object ReadObject<T>(string name, params JsonConverter[] jsonConverters)
        {
            // A null result from the app path falls back to BasePath. Unlike ReadString, errors
            // are not wrapped here.
            return ReadObjectImpl<T>(name, RegistryPath, jsonConverters) ?? 
                   ReadObjectImpl<T>(name, BasePath, jsonConverters);
        }

        /// <summary>
        /// Read from a subpath of the established path (i.e. BasePath + subPath), with a fallback
        /// to the default path in case the value does not exist in the subpath.
        /// </summary>
        /// <typeparam name="T"></typeparam>
        /// <param name="name"></param>
        /// <param name="subPath"></param>
        /// <param name="jsonConverters"></param>
        /// <returns></returns>
        public override object ReadObject<T>(string name, string subPath, params JsonConverter[] jsonConverters)
        {
            // subPath is appended as-is with no separator added, so it must carry its own leading
            // backslash.
            return ReadObjectImpl<T>(name, RegistryPath + subPath, jsonConverters) ??
                   ReadObjectImpl<T>(name, BasePath + subPath, jsonConverters);
        }
    }
}
