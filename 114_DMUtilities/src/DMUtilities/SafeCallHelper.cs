/*
 * Static wrappers that turn failures in COM lookup, directory creation, registry reads, late-bound
 * property access and clipboard clearing into a log entry and a fallback value. No wrapper throws
 * to the caller; each read returns false, an empty string, null or the supplied default instead.
 * DebuggerStepThrough keeps the debugger from stepping into these wrappers.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Reflection;
using System.Windows;
using EvtaTra.Utilities;
using Microsoft.VisualBasic;
using Microsoft.Win32;

namespace DMUtilities
{
    public static class SafeCallHelper
    {
        [DebuggerStepThrough]
        public static object TryGetObject(string pathName = null, string className = null)
        {
            try
            {
                // This is Visual Basic's GetObject: given only a class name it returns a running
                // COM instance, and given a path it opens that file's object; any failure gives
                // null.
                return Interaction.GetObject(pathName, className);
            }
            catch (Exception e)
            {
                Logger.LogDebug($"Failed to get object with pathName [{pathName}] and className [{className}]", e, 4);
                return null;
            }
        }

        [DebuggerStepThrough]
        public static void TryMakeDir(string path)
        {
            try
            {
                Directory.CreateDirectory(path);
            }
            catch (Exception e)
            {
                Logger.LogDebug("Failed to create directory: " + path, e);
            }
        }

        [DebuggerStepThrough]
        public static bool GetBooleanRegValue(string key, string valueName)
        {
            try
            {
                // Registry.GetValue returns null for a missing key, so ToString throws and the
                // result is false; a missing value returns the false default, whose text "False"
                // parses to false.
                var value = Registry.GetValue(key, valueName, false).ToString();
                return bool.Parse(value);
            }
            catch (Exception)
            {
                return false;
            }
        }

        [DebuggerStepThrough]
        public static string GetStringRegValue(string key, string valueName)
        {
            try
            {
                // A missing key gives null and therefore the empty string through the catch; a
                // missing value gives the empty-string default directly.
                return Registry.GetValue(key, valueName, string.Empty).ToString();
            }
            catch (Exception)
            {
                return string.Empty;
            }
        }

        [DebuggerStepThrough]
        public static T SafeGetPropertyValue<T>(object obj, string propertyName, T defaultValue)
        {
            try
            {
                // InvokeMember binds by name at run time, so it also reaches COM objects through
                // their dispatch interface; a null obj, an unknown name or a failed cast to T all
                // return defaultValue.
                return (T) obj.GetType().InvokeMember(propertyName, BindingFlags.GetProperty, null, obj, null);
            }
            catch (Exception e)
            {
                Logger.LogWarning(string.Empty, e);
                return defaultValue;
            }
        }

        [DebuggerStepThrough]
        public static void SafeSetPropertyValue<T>(object obj, string propertyName, T newValue)
        {
            try
            {
                obj.GetType().InvokeMember(propertyName, BindingFlags.SetProperty, null, obj, new object[] {newValue});
            }
            catch (Exception e)
            {
                Logger.LogWarning(string.Empty, e);
            }
        }

        [DebuggerStepThrough]
        public static T GetEnumRegValue<T>(string key, string valueName, T defaultValue)
            where T : struct
        {
            try
            {
                // The default's own name serves as the registry default, so a missing value parses
                // back to defaultValue.
                var value = Registry.GetValue(key, valueName, defaultValue.ToString()).ToString();
                return SafeConvertToEnum(value, defaultValue);
            }
            catch (Exception)
            {
                return defaultValue;
            }
        }

        private static T SafeConvertToEnum<T>(string value, T defaultValue)
            where T : struct
        {
            // Parsing ignores case, so "high" matches a member named High; Enum.TryParse also
            // accepts numeric strings.
            return !Enum.TryParse<T>(value, ignoreCase: true, result: out T convertedValue) ? defaultValue : convertedValue;
        }

        [DebuggerStepThrough]
        public static void SafeClearClipboard()
        {
            try
            {
                // This is the WPF clipboard; the call can fail while another process holds the
                // clipboard open.
                Clipboard.Clear();
            }
            catch (Exception e)
            {
                Logger.LogDebug("Failed to clear clipboard", e);
            }
        }
    }
}
