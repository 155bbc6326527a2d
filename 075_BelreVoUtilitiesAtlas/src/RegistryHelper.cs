using System;
using System.Linq;
using System.Runtime.InteropServices;
using BelreVo.Interop.FDSSettingsDLL;
using Microsoft.Win32;

namespace BelreVo.Utilities.Atlas
{
	public class RegistryHelper
	{
		/// <summary>
		/// Returns null when the key or value is missing (read as -1) or when the read throws.
		/// Otherwise it returns true only for 1.
		/// </summary>
		private static bool? CheckInternalUserRegKey(RegistryKey baseKey, string subKey, string name)
		{
			try
			{
				var internalKey = baseKey.OpenSubKey(subKey);
				int? val0 = internalKey == null ? -1 : (int)internalKey.GetValue(name, -1);
				if (val0 != -1)
					return val0 == 1;
			}
			catch
			{
				// ignored
			}
			return null;
		}

		private static readonly Guid CLSID_FDSSettings = typeof(FDSSettingsClass).GUID;

		/// <summary>
		/// Determine if a given key exists in the BelreVo Data Services section.
		/// </summary>
		/// <param name="keyPath">Full path of settings to look up</param>
		/// <param name="keyName">Name of a hypothetical key</param>
		/// <returns>Flag indicating whether a given key exists in the BelreVo Data Services section</returns>
		public static bool RegistryKeyExists(string keyPath, string keyName)
		{
			IFDSSettings settings = null;

			try
			{
				settings = CoCreateInstanceInProc.Create<IFDSSettings>(CLSID_FDSSettings);

				settings.open(keyPath, (int)FDSSettingsConstants.FDS_RA,
					(int)FDSSettingsConstants.FDS_MP);

				// Subkey names are compared ignoring case. Setting names in RegistrySettingExists
				// are compared exactly.
				return ((object[])settings.getSubKeyNames())
						.Cast<string>()
						.Where(subKey => subKey.Equals(keyName, StringComparison.InvariantCultureIgnoreCase))
						.Any();
			}
			finally
			{
				// The settings object is always closed and released, even when open or the lookup
				// throws. Exceptions still propagate to the caller.
				if (settings != null)
				{
					settings.close();
					if (Marshal.IsComObject(settings)) Marshal.ReleaseComObject(settings);
				}
			}
		}

		/// <summary>
		/// Determine if a given key exists in the BelreVo Data Services section.
		/// </summary>
		/// <param name="registryPath">Full path of settings to look up</param>
		/// <param name="settingName">Name of a hypothetical setting</param>
		/// <returns>Flag indicating whether a given setting exists in the BelreVo Data Services section</returns>
		public static bool RegistrySettingExists(string registryPath, string settingName)
		{
			IFDSSettings settings = null;

			try
			{
				settings = CoCreateInstanceInProc.Create<IFDSSettings>(CLSID_FDSSettings);

				settings.open(registryPath, (int)FDSSettingsConstants.FDS_RA,
					(int)FDSSettingsConstants.FDS_MP);

				return Array.Exists((string[])settings.getValueNames(), s => s.Equals(settingName));
			}
			finally
			{
				if (settings != null)
				{
					settings.close();
					if (Marshal.IsComObject(settings)) Marshal.ReleaseComObject(settings);
				}
			}
		}

		/// <summary>
		/// Read integer value from the BelreVo Data Services section.
		/// </summary>
		/// <param name="registryPath">Full path of settings to look up</param>
		/// <param name="settingName">Name of a setting to look up</param>
		/// <returns>Integer value of registry setting</returns>
		public static int GetRegistryIntSetting(string registryPath, string settingName)
		{
			IFDSSettings settings = null;
			try
			{
				settings = CoCreateInstanceInProc.Create<IFDSSettings>(CLSID_FDSSettings);

				settings.open(registryPath, (int)FDSSettingsConstants.FDS_RA,
					(int)FDSSettingsConstants.FDS_MP);

				int valueInt;
				// If the setting is missing, the COM call's failure propagates. The overloads that
				// take a default check existence first.
				settings.getDWORDValue(settingName, out valueInt);
				return valueInt;
			}
			finally
			{
				if (settings != null)
				{
					settings.close();
					if (Marshal.IsComObject(settings)) Marshal.ReleaseComObject(settings);
				}
			}
		}

		/// <summary>
		/// Read integer value from the BelreVo Data Services section or return a default
		/// value if the setting does not exist.
		/// </summary>
		/// <param name="registryPath">Full path of settings to look up</param>
		/// <param name="settingName">Name of a setting to look up</param>
		/// <param name="defaultValue">Fallback if setting is not found</param>
		/// <returns>Integer value of registry setting or fallback</returns>
		public static int GetRegistryIntSetting(string registryPath, string settingName, int defaultValue)
		{
			return RegistrySettingExists(registryPath, settingName)
				? GetRegistryIntSetting(registryPath, settingName)
				: defaultValue;
		}

		/// <summary>
		/// Read enumeration value from the BelreVo Data Services section or return a default
		/// value if the setting does not exist.
		/// </summary>
		/// <typeparam name="T">Type of enumeration to read</typeparam>
		/// <param name="registryPath">Full path of settings to look up</param>
		/// <param name="settingName">Name of a setting to look up</param>
		/// <param name="defaultValue">Fallback if setting is not found</param>
		/// <returns>Enumeration value of registry setting or fallback</returns>
		public static T GetRegistryEnumSetting<T>(string registryPath, string settingName, T defaultValue)
			where T : struct, IConvertible
		{
			Type enumType = typeof(T);
			// The constraint cannot restrict T to an enum, so the check happens at run time.
			if (!enumType.IsEnum)
				throw new ArgumentException(string.Format("{0} must be an Enum type", enumType.ToString()),
					enumType.ToString());
			if (RegistrySettingExists(registryPath, settingName))
			{
				int value = GetRegistryIntSetting(registryPath, settingName);

				// A stored number with no matching enum member yields the default instead of an
				// undefined value.
				if (Enum.IsDefined(enumType, value))
					return (T)Enum.ToObject(enumType, value);
			}

			return defaultValue;
		}

		/// <summary>
		/// Read string value from the BelreVo Data Services section.
		/// </summary>
		/// <param name="registryPath">Full path of settings to look up</param>
		/// <param name="settingName">Name of a setting to look up</param>
		/// <returns>String value of registry setting</returns>
		public static string GetRegistryStringSetting(string registryPath, string settingName)
		{
			IFDSSettings settings = null;

			try
			{
				settings = CoCreateInstanceInProc.Create<IFDSSettings>(CLSID_FDSSettings);

				settings.open(registryPath, (int)FDSSettingsConstants.FDS_RA,
					(int)FDSSettingsConstants.FDS_MP);

				string value;
				settings.getStringValue(settingName, out value, (int)eExpandType.XPT_None);

				return value;
			}
			finally
			{
				if (settings != null)
				{
					settings.close();
					if (Marshal.IsComObject(settings)) Marshal.ReleaseComObject(settings);
				}
			}
		}

		/// <summary>
		/// Read string value from the BelreVo Data Services section or return a default
		/// value if the setting does not exist.
		/// </summary>
		/// <param name="registryPath">Full path of settings to look up</param>
		/// <param name="settingName">Name of a setting to look up</param>
		/// <param name="defaultValue">Fallback if setting is not found</param>
		/// <returns>String value of registry setting or fallback</returns>
		public static string GetRegistryStringSetting(string registryPath, string settingName, string defaultValue)
		{
			return RegistrySettingExists(registryPath, settingName)
				? GetRegistryStringSetting(registryPath, settingName)
				: defaultValue;
		}

		/// <summary>
		/// Retrieve Boolean value from the BelreVo Data Services section or return a
		/// default value if the setting does not exist.
		/// </summary>
		/// <param name="registryPath">Full path of settings to look up</param>
		/// <param name="settingName">Name of a setting to look up</param>
		/// <param name="defaultVal">Fallback if setting is not found</param>
		/// <returns>Boolean value of registry setting or fallback</returns>
		public static bool GetRegistryBoolSetting(string registryPath, string settingName, bool defaultVal)
		{
			// Only 1 reads as true, so 2 or -1 read as false.
			return RegistrySettingExists(registryPath, settingName)
				? GetRegistryIntSetting(registryPath, settingName) == 1
				: defaultVal;
		}

		/// <summary>
		/// Write a setting's value in the BelreVo Data Services section. Various common
		/// key misses and COM exceptions are caught, else the function will terminate
		/// with an error.
		/// </summary>
		/// <param name="registryPath">Full path of settings to look up</param>
		/// <param name="settingName">Name of a setting to write</param>
		/// <param name="val">Integer value of setting</param>
		/// <returns>true if value was written successfully, or false</returns>
		public static bool SetRegistryIntSetting(string registryPath, string settingName, int val)
		{
			IFDSSettings settings = null;

			try
			{
				settings = CoCreateInstanceInProc.Create<IFDSSettings>(CLSID_FDSSettings);

				// Writes open the key read-write. Reads above open it with FDS_MP instead.
				settings.open(registryPath, (int)FDSSettingsConstants.FDS_RA,
					(int)FDSSettingsConstants.FDS_RW);

				settings.setDWORDValue(settingName, val);

				return true;
			}
			catch (COMException cex)
			{
				Log.Error("Unable to write a value to the registry", cex);
			}
			finally
			{
				if (settings != null)
				{
					settings.close();
					if (Marshal.IsComObject(settings)) Marshal.ReleaseComObject(settings);
				}
			}

			return false;
		}

		/// <summary>
		/// Write a setting's value in the BelreVo Data Services section. Various common
		/// key misses and COM exceptions are caught, else the function will terminate
		/// with an error.
		/// </summary>
		/// <param name="registryPath">Full path of settings to look up</param>
		/// <param name="settingName">Name of a setting to write</param>
		/// <param name="val">String value of setting</param>
		/// <returns>true if value was written successfully, or false</returns>
		public static bool SetRegistryStringSetting(string registryPath, string settingName, string val)
		{
			IFDSSettings settings = null;

			try
			{
				settings = CoCreateInstanceInProc.Create<IFDSSettings>(CLSID_FDSSettings);

				settings.open(registryPath, (int)FDSSettingsConstants.FDS_RA,
					(int)FDSSettingsConstants.FDS_RW);

				settings.setStringValue(settingName, val);

				return true;
			}
			catch (COMException cex)
			{
				Log.Error("Unable to write a value to the registry", cex);
			}
			finally
			{
				if (settings != null)
				{
					settings.close();
					if (Marshal.IsComObject(settings)) Marshal.ReleaseComObject(settings);
				}
			}

			return false;
		}

		/// <summary>
		/// Write a setting's value in the BelreVo Data Services section. Various common
		/// key misses and COM exceptions are caught, else the function will terminate
		/// with an error.
		/// </summary>
		/// <param name="registryPath">Full path of settings to look up</param>
		/// <param name="settingName">Name of a setting to write</param>
		/// <param name="val">Boolean value of setting</param>
		/// <returns>true if value was written successfully, or false</returns>
		public static bool SetRegistryBoolSetting(string registryPath, string settingName, bool val)
		{
			return SetRegistryIntSetting(registryPath, settingName, val ? 1 : 0);
		}
	}
}
