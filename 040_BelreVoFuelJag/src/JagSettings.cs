using System;
using Microsoft.Win32;

namespace BelreVo.Fuel.Jag
{
    /// <summary>
    /// This class is responsible for reading settings for the jag editor.
    /// The settings are in the registry.
    /// </summary>
    public class JagSettings
    {
        /// <summary>
        /// Registry.GetValue takes a full path that begins with the hive name. Every setting below
        /// is read from this one key.
        /// </summary>
        private const string JagRegistryKey = @"HKEY_CURRENT_USER\SOFTWARE\BelreVo\APW\apwSettings\Jag";

        /// <summary>
        /// Get where the jag homepage is defined to be (for now)
        /// </summary>
        public static HomepageLogic HomepageConfig
        {
            // Returns Lima when the value is missing, unreadable or not a member name or number.
            get { return GetEnumRegValue("HomepageConfig", HomepageLogic.Lima); }
        }

        /// <summary>
        /// User defined fallback page
        /// </summary>
        public static HomepageFallback HomepageDefault
        {
            get { return GetEnumRegValue("HomepageDefault", HomepageFallback.Jag); }
        }

        /// <summary>
        /// Get whether jag is to be launched only to the styleset management modal
        /// </summary>
        public static bool StylesetModeOnly
        {
            // Reads true only when the stored text parses as a boolean, such as "True" or "false".
            // A DWORD 1 reads as false.
            get { return GetBooleanRegValue("StylesetModeOnly"); }
        }

        /// <summary>
        /// A PACE setting that causes the browser toolbar to be enabled and disabled
        /// </summary>
        public static bool ShowBrowserToolbar
        {
            get { return GetBooleanRegValue("ShowBrowserToolbar"); }
        }

        /// <summary>
        /// Set this to bypass the browser-control for debugging
        /// </summary>
        public static bool DontCreateBrowser
        {
            get { return GetBooleanRegValue("DontCreateBrowser"); }
        }

        /// <summary>
        /// Set this to bypass the FDS chart-control for debugging
        /// </summary>
        public static bool DontCreateFdsChart
        {
            get { return GetBooleanRegValue("DontCreateFdsChart"); }
        }


        private static bool GetBooleanRegValue(string valueName)
        {
            return SafeCallHelper.GetBooleanRegValue(JagRegistryKey, valueName);
        }


        private static string GetStringRegValue(string valueName)
        {
            return SafeCallHelper.GetStringRegValue(JagRegistryKey, valueName);
        }


        /// <summary>
        /// The struct constraint is required by Enum.TryParse.
        /// </summary>
        private static T GetEnumRegValue<T>(string valueName, T defaultValue) where T : struct
        {
            return SafeCallHelper.GetEnumRegValue(JagRegistryKey, valueName, defaultValue);
        }


        /// <summary>
        /// This helper class will safely access the registry.  All of the functions in this class will
        /// throw an exception if something unexpected happens.  If the registry key or value is not
        /// there, then it will return the value that was passed as the default.
        /// </summary>
        private static class SafeCallHelper
        {
            /// <summary>
            /// There are times where we are only interested in checking if a certain value is true.
            /// We can use this function to read a value from a key.  If the string is true or false,
            /// return accordingly, else return false.
            /// </summary>
            /// <param name="key">The key to read from</param>
            /// <param name="valueName">The name of the value to read from</param>
            /// <returns>The value of boolean of the value</returns>
            [System.Diagnostics.DebuggerStepThrough]
            public static bool GetBooleanRegValue(string key, string valueName)
            {
                try
                {
                    // When the value is missing, the default false becomes "False" and parses to
                    // false. When the key is missing, GetValue returns null, so ToString throws
                    // and the catch returns false.
                    return bool.Parse(Registry.GetValue(key, valueName, false).ToString());
                }
                catch (Exception)
                {
                    return false;
                }
            }


            /// <summary>
            /// Read from a key and value the provided string
            /// </summary>
            /// <param name="key">Key to read from</param>
            /// <param name="valueName">Value to read from</param>
            /// <returns>The string that is in the registry</returns>
            [System.Diagnostics.DebuggerStepThrough]
            public static string GetStringRegValue(string key, string valueName)
            {
                try
                {
                    // A missing value gives the empty default. A missing key gives null, which
                    // throws and also ends as an empty string.
                    return Registry.GetValue(key, valueName, string.Empty).ToString();
                }
                catch (Exception)
                {
                    return string.Empty;
                }
            }


            /// <summary>
            /// Read an enum value from the registry.  Allows users to write the names of the
            /// value in the case insensitive form and allows writing of the number equivalant.
            /// </summary>
            /// <typeparam name="T">The enum of the type</typeparam>
            /// <param name="key">The key to read from</param>
            /// <param name="valueName">The value name to read from</param>
            /// <param name="defaultValue">What to return if there was a failure</param>
            /// <returns>Coverted enum or the defaultValue</returns>
            [System.Diagnostics.DebuggerStepThrough]
            public static T GetEnumRegValue<T>(string key, string valueName, T defaultValue) where T : struct
            {
                try
                {
                    // The default is passed as its name, so a missing value parses back to
                    // defaultValue itself.
                    return SafeConvertToEnum(Registry.GetValue(key, valueName, defaultValue.ToString()).ToString(), defaultValue);
                }
                catch (Exception)
                {
                    return defaultValue;
                }
            }


            private static T SafeConvertToEnum<T>(string value, T defaultValue) where T : struct
            {
                T enumValue;
                // Matching ignores case, so "external" gives External. Numeric text is also
                // accepted, even a number with no named member, such as "7".
                return !Enum.TryParse(value, true, out enumValue) ? defaultValue : enumValue;
            }
        }


        /// <summary>
        /// The numbers matter because a numeric registry value maps by number: 0 is Lima, 1 is
        /// Internal and 2 is External.
        /// </summary>
        public enum HomepageLogic
        {
            /// <summary>
            /// Obtain the URL from Lima URL selector
            /// </summary>
            Lima = 0,
            /// <summary>
            /// Obtain the URL from APW server environment
            /// </summary>
            Internal,
            /// <summary>
            /// Send users to the hard-coded external URL
            /// </summary>
            External,
        }


        /// <summary>
        /// A numeric registry value maps by number: 0 is Jag and 1 is Staging.
        /// </summary>
        public enum HomepageFallback
        {
            /// <summary>
            /// Follow the PROD homepage
            /// </summary>
            Jag = 0,
            /// <summary>
            /// Follow the STAGING homepage
            /// </summary>
            Staging,
        }


        public static class Url
        {
            /// <summary>
            /// Production homepage
            /// </summary>
            public const string External = "https://charts.example/";
            /// <summary>
            /// Staging homepage
            /// </summary>
            public const string Staging = "https://charts-staging.example/";
        }
    }
}
