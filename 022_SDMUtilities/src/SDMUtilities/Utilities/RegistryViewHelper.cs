/*
 * Reads one registry value, trying the 32-bit view first and using the 64-bit view only when that
 * lookup yields null.
 */
using System.Linq;

using Microsoft.Win32;


namespace SDMUtilities.Utilities
{
    public class RegistryViewHelper
    {
        /// <summary>
        /// get a reg value from either 64 regkey or 32 regkey
        /// </summary>
        public static object Get64Or32BitRegValue(string RegPath, string ValueName = "", RegistryHive hive = RegistryHive.LocalMachine) =>
            GetRegValue(RegistryView.Registry32, RegPath, ValueName, hive) ?? GetRegValue(RegistryView.Registry64, RegPath, ValueName, hive);

        /// <summary>
        /// Returns null when the subkey is missing or the value is absent; an empty value name
        /// reads the key's default value. Both keys are disposed on every path.
        /// </summary>
        private static object GetRegValue(RegistryView view, string regPath, string ValueName, RegistryHive hive)
        {
            using (RegistryKey registryKey = RegistryKey.OpenBaseKey(hive, view))
            {
                if (registryKey == null) return null;

                using (RegistryKey regKey = registryKey.OpenSubKey(regPath))
                {
                    if (regKey == null) return null;

                    return regKey.GetValue(ValueName);
                }
            }
        }
    }
}
