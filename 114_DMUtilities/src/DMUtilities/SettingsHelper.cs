/*
 * Reads settings from the registry, trying the current user first, then the local machine, then a
 * default. Also reads or writes single child elements of the UserSettings node in an XML
 * preferences file. GetXElement loads the file and finds the node, SetSettingEntry and GetSetting
 * work on that node with caller-supplied string conversions, and the two RalroMex methods wrap
 * that sequence around a file path, saving the root element after a write. Read failures are
 * logged and answered with the default value.
 */
using System;
using System.IO;
using System.Xml.Linq;
using EvtaTra.Utilities;
using Microsoft.Win32;

namespace DMUtilities
{
    /// <summary>
    /// Thrown by GetXElement when the root element has no child with the requested name.
    /// </summary>
    public class ElementNotFoundException : Exception
    {
        public ElementNotFoundException(string filePath, string nodeName) : 
            base($"Failed to obtain root element from XML file with path {filePath} and node name {nodeName}"){}
    }

    public static class SettingsHelper
    {
        public const string UserSettingsXmlElementName = "UserSettings";
        public const string AutoColorOnXmlElementName = "bAutoColorOn";
        public const string UserDataFileName = "UserPreferences.xml";

        /// <summary>
        /// Returns defaultValue when neither hive holds the value or when conversion fails.
        /// </summary>
        public static T ReadDmRegSetting<T>(string key, string valueName, T defaultValue, Func<object, T> converter = null, bool shouldLogException = true)
        {
            try
            {
                object settingValue = null;

                var hkcuSubKey = @"\SOFTWARE\BelreVo\RalroMex\" + key;

                try
                {
                    // The same relative path is tried under HKEY_CURRENT_USER first, so a per-user
                    // value always takes precedence over the machine-wide one.
                    var hkcuKey = Registry.CurrentUser.OpenSubKey(hkcuSubKey, RegistryKeyPermissionCheck.ReadSubTree);
                    if(hkcuKey != null)
                        settingValue = hkcuKey.GetValue(valueName);
                }
                catch (Exception exception)
                {
                    // shouldLogException controls every log call in this method, including the
                    // final error.
                    if (shouldLogException)
                    {
                        Logger.LogDebug($"Failed to get registry setting for HKCU with key: {key} value: {valueName}", exception);
                    }
                }

                if (settingValue == null)
                {
                    try
                    {
                        var hklmKey = Registry.LocalMachine.OpenSubKey(hkcuSubKey, RegistryKeyPermissionCheck.ReadSubTree);
                        if(hklmKey != null)
                            settingValue = hklmKey.GetValue(valueName);
                    }
                    catch (Exception exception)
                    {
                        if (shouldLogException)
                        {
                            Logger.LogDebug($"Failed to get registry setting for HKLM with key: {key} value: {valueName}", exception);
                        }
                    }
                }

                if (settingValue == null)
                {
                    return defaultValue;
                }

                // Without a converter, the raw registry object must already be a T: a DWORD comes
                // back as an int, so asking for bool throws InvalidCastException, which the outer
                // catch turns into defaultValue.
                return converter == null ? (T)settingValue : converter(settingValue);
            }
            catch (Exception exception)
            {
                if (shouldLogException)
                {
                    Logger.LogError($"Failed to get registry setting for HKCU with key: {key} value: {valueName}", exception);
                }

                return defaultValue;
            }
        }

        public static XElement GetXElement(string filePath, string nodeName, out XElement rootElement)
        {
            // Each failure has its own exception type (missing file, no root, or no child named
            // nodeName), and these reach the caller.
            if (!File.Exists(filePath)) throw new FileNotFoundException("Provided XML path is invalid: " + filePath);

            var settings = XDocument.Load(filePath);
            rootElement = settings.Root;
            if (rootElement == null) throw new RootElementNotFoundException(filePath);

            // Element returns only the first direct child with this name and does not search
            // deeper descendants.
            var userSettingsTree = rootElement.Element(nodeName);
            if (userSettingsTree == null) throw new ElementNotFoundException(filePath, nodeName);
            return userSettingsTree;
        }

        public static XElement GetXElement(string filePath, string nodeName)
        {
            XElement _;
            return GetXElement(filePath, nodeName, out _);
        }

        public static void SetSettingEntry<T>(XElement settingsElement, string settingName, T data, Func<T, string> toString, bool createIfNotExist = true)
        {
            // Set settings
            try
            {
                // An absent setting is created as an empty child before anything else happens.
                var settingElement = settingsElement.Element(settingName);
                if (settingElement == null)
                {
                    settingElement = new XElement(settingName);
                    settingsElement.Add(settingElement);
                }

                if (toString == null)
                {
                    Logger.LogError("No ToString conversion delegate. Please make sure US-Culture type conversion delegate is passed in. Setting will not be set.");
                    return;
                }

                var stringData = toString(data);
                // Replaces all existing content with one CDATA section, so any text is stored
                // without escaping and earlier children are dropped.
                settingElement.ReplaceNodes(new XCData(stringData));
            }
            catch (Exception e)
            {
                Logger.LogError("Failed to set setting XML entry", e);
            }
        }

        public static T GetSetting<T>(XElement settingsElement, string settingName, T defaultValue, Func<string, T> castingFunc)
        {
            try
            {
                var settingElement = settingsElement.Element(settingName);
                // Value concatenates the element's text, including CDATA written by
                // SetSettingEntry, before castingFunc converts it; if castingFunc throws,
                // defaultValue is returned.
                if (settingElement != null) return castingFunc(settingElement.Value);

                Logger.LogError("Setting element is missing");
                return defaultValue;
            }
            catch (Exception e)
            {
                Logger.LogError("Failed to get setting with setting name: " + settingName, e);
                return defaultValue;
            }
        }

        public static void SetSettingToRalroMexUserPreference<T>(string settingFilePath, string settingName, T data, Func<T, string> toString, bool createIfNotExist = true)
        {
            XElement settings;
            XElement _;
            try
            {
                // The out parameter captures the document root, which is what gets saved below.
                settings = GetXElement(settingFilePath, UserSettingsXmlElementName, out _);
            }
            catch (Exception e)
            {
                Logger.LogError("Failed to set setting through XML", e);
                return;
            }

            SetSettingEntry(settings, settingName, data, toString, createIfNotExist);

            // Saving the root element rewrites the whole file at the same path; errors here are
            // not caught and reach the caller.
            _.Save(settingFilePath);
        }

        public static T GetSettingFromRalroMexUserPreference<T>(string settingFilePath, string settingName, T defaultValue, Func<string, T> castingFunc)
        {
            // The elapsed time is logged at debug level only when the registry performance flag is
            // set.
            using (new PerformanceLogger("Get setting from DM XML"))
            {
                XElement settings;
                try
                {
                    settings = GetXElement(settingFilePath, UserSettingsXmlElementName);
                }
                catch (Exception e)
                {
                    Logger.LogError("Failed to set setting through XML", e);
                    return defaultValue;
                }

                return GetSetting(settings, settingName, defaultValue, castingFunc);
            }
        }

        /// <summary>
        /// bool.Parse accepts True or False in any case, matching what BooleanToString writes, so
        /// values round-trip.
        /// </summary>
        public static readonly Func<string, bool> BooleanCaster = (s) => bool.Parse(s);
        public static readonly Func<bool, string> BooleanToString = (b) => b.ToString();
    }
}
