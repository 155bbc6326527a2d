/*
 * Persists typed settings as XML strings under a fixed key path in an FDSSettingsClass store. Set
 * and Get serialize with the DMUtilities.SerializerFactory serializer for the type. They go
 * through SetString and GetString, which open the store, read or write one value and close it on
 * each call. Failures are logged, not thrown: writes return false and reads return the caller's
 * default.
 */
namespace BelreVo.SDM.Lib.Utilities
{
    using System;
    using System.IO;
    using System.Xml.Linq;
    using EvtaTra.Utilities;
    using Interop.FDSSettingsDLL;

    internal static class SettingsStore
    {
        private static readonly FDSSettingsClass SettingsStoreObj = new FDSSettingsClass();

        private const string BasePath = @"RalroMex\SourceDocumentManager";
        internal static bool Set<T>(string name, T value)
        {
            try
            {
                var sw = new StringWriter();
                DMUtilities.SerializerFactory.GetSerializer(typeof(T)).Serialize(sw, value);
                return SetString(name, sw.ToString());    
            }
            catch (Exception e)
            {
                Logger.LogError($"Caught exception: {e.Message}");
                return false;
            }
        }

        internal static T Get<T>(string name, T defaultValue)
        {
            // GetString returns "" when the read throws, so a store failure and a missing setting
            // both yield defaultValue.
            var xml = GetString(name);
            if (string.IsNullOrEmpty(xml))
            {
                return defaultValue;
            }

            using (var sr = new StringReader(xml))
            {
                try
                {
                    // The serializer is chosen by T, so reading with a different T than was
                    // written can fail and yield defaultValue.
                    return (T) DMUtilities.SerializerFactory.GetSerializer(typeof (T)).Deserialize(sr);
                }
                catch (Exception e)
                {
                    Logger.LogError($"Caught exception: {e.Message}");
                    return defaultValue;
                }
            }
        }

        private static void LogXmlParsingFailure(string settingName, string xml, Exception ex)
        {
            Logger.LogDebug(
                $"Failed to parse {settingName} from xml due to exception: {ex.Message}. Using default window state. \nXML Content: \n{xml}");
        }

        /// <summary>
        /// Expects child elements Width and Height:
        /// &lt;Size&gt;&lt;Width&gt;800&lt;/Width&gt;&lt;Height&gt;600&lt;/Height&gt;&lt;/Size&gt;
        /// gives 800 by 600. A missing element returns defaultValue. Empty or malformed XML, or a
        /// non-integer value, throws inside the try; the error is logged under the name WindowSize
        /// and defaultValue is returned.
        /// </summary>
        public static System.Drawing.Size GetSizeSetting(string name, System.Drawing.Size defaultValue)
        {
            string xml = GetString(name);
            try
            {
                const string tWidth = "Width";
                const string tHeight = "Height";
                var xElement = XElement.Parse(xml).Element(tWidth);
                var yElement = XElement.Parse(xml).Element(tHeight);
                if (xElement == null || yElement == null)
                {
                    return defaultValue;
                }
                var w = xElement.Value;
                var h = yElement.Value;
                return new System.Drawing.Size(Convert.ToInt32(w), Convert.ToInt32(h));
            }
            catch (Exception e)
            {
                LogXmlParsingFailure("WindowSize", xml, e);
                return defaultValue;
            }
        }


        #region Regional Settings Access

        private static bool SetString(string name, string value)
        {
            try
            {
                SettingsStoreObj.open(BasePath, 7, 1);
                SettingsStoreObj.setStringValue(name, value);
                SettingsStoreObj.close();
                return true;
            }
            catch (Exception e)
            {
                Logger.LogError($"Caught exception: {e.Message}");
                return false;
            }
        }

        private static string GetString(string name)
        {
            try
            {
                SettingsStoreObj.open(BasePath, 7, 0);
                SettingsStoreObj.getStringValue(name, out var value, 0);
                SettingsStoreObj.close();
                return value;
            }
            catch (Exception e)
            {
                Logger.LogError($"Caught exception: {e.Message}");
                return "";
            }
        }
        #endregion
    }
}
