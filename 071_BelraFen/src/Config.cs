/*
 * Reads configuration from the registry on every property access, with no caching. Diagnostic
 * values come from a fixed HKCU key through GetDiagnosticSetting. Deployed values come from the
 * AtlasSettings subkey through RegistryHelper. A missing, unreadable or unparsable value falls
 * back to a default.
 */
using System;
using Microsoft.Win32;
using BelreVo.Utilities.Atlas;

namespace BelraFen
{
	public static class Config
	{
		public enum Service
		{
			Mock,
			UserSettings
		}

		private const string DiagnosticRegSubkey = @"HKEY_CURRENT_USER\Software\BelreVo\AtlasSettings\Diagnostic";
		private const string DeployedSettingsSubkey = "AtlasSettings";

		/// <summary>
		/// A plain field rather than a registry value; AtlasSettingsServer reads it on every
		/// settings operation.
		/// </summary>
		public static bool ShouldDisableServer = false;
		private static int _defaultOrphanedOperationInterval = 5;

		public static Service SettingsService
		{
			get
			{
				var setting = GetDiagnosticSetting("Service");
				// Matching ignores case. A missing value arrives as "", which, like any unknown
				// text, falls to UserSettings.
				switch (setting.ToLower())
				{
					case "usersettings": return Service.UserSettings;
					case "mock": return Service.Mock;
					default: return Service.UserSettings;
				}
			}
		}

		public static string JsonFile
		{
			get { return GetDiagnosticSetting("JsonFile"); }
		}

		public static bool ShouldShowUI
		{
			get
			{
				var setting = GetDiagnosticSetting("ShouldShowUI");
				// Only text that parses as true enables the flag; a missing value gives false.
				return ConvertRegStringToBool(setting);
			}
		}

		public static bool DisableCompletionUsage
		{
			get
			{
				var setting = GetDiagnosticSetting("DisableCompletionUsage");
				return ConvertRegStringToBool(setting);
			}
		}

		public static bool PreventAutoShutdown
		{
			get
			{
				var setting = GetDiagnosticSetting("PreventAutoShutdown");
				return ConvertRegStringToBool(setting);
			}
		}

		public static bool EnableCompletionDiagnostics
		{
			get
			{
				var setting = GetDiagnosticSetting("EnableCompletionDiagnostics");
				return ConvertRegStringToBool(setting);
			}
		}

		public static string SectionName
		{
			get { return GetDiagnosticSetting("SectionName", "ATLAS_OFFLINE_SETTINGS_V1_01"); }
		}

		public static string BasePath
		{
			get
			{
				// Slashes are added as needed: "public/x" becomes "/public/x/", and an empty
				// stored value becomes "/".
				var value = GetDiagnosticSetting("BasePath", "/public/belrevo/");

				if (!value.StartsWith("/"))
				{
					value = "/" + value;
				}

				if (!value.EndsWith("/"))
				{
					value += "/";
				}

				return value;
			}
		}

		internal static int DelayStartingServer
		{
			get
			{
				int result;
				var stringValue = GetDiagnosticSetting("DelayStartingServer", "0");
				// A non-numeric value gives 0, the same as the default.
				return int.TryParse(stringValue, out result) ? result : 0;
			}
		}

		public static bool LaunchWithoutLoad
		{
			// The default is "True", so a missing key means enabled, the reverse of the diagnostic
			// flags.
			get { return ConvertRegStringToBool(RegistryHelper.GetRegistryStringSetting(DeployedSettingsSubkey, "LaunchWithoutLoad", "True")); }
		}

		public static bool AllowLocalCredentials
		{
			get { return ConvertRegStringToBool(RegistryHelper.GetRegistryStringSetting(DeployedSettingsSubkey, "AllowLocalCredentials", "True")); }
		}

		public static int AlvatecAdminTimeout
		{
			get { return RegistryHelper.GetRegistryIntSetting(DeployedSettingsSubkey, "AlvatecAdminTimeout", 10); }
		}

		public static int OrphanedOperationIntervalInMinutes
		{
			get { return RegistryHelper.GetRegistryIntSetting(DeployedSettingsSubkey, "OrphanedOperationInterval", _defaultOrphanedOperationInterval); }
		}

		public static string ProcessesToKeepRunningFor
		{
			get { return RegistryHelper.GetRegistryStringSetting(DeployedSettingsSubkey, "ProcessesToKeepRunningFor", null); }
		}

		/// <summary>
		/// Null or any text that is not a boolean gives false.
		/// </summary>
		private static bool ConvertRegStringToBool(string regVal)
		{
			bool b;
			return bool.TryParse(regVal, out b) && b;
		}

		private static string GetDiagnosticSetting(string settingName, string defaultValue = "")
		{
			try
			{
				// Registry.GetValue returns null when the key itself is absent, which the next
				// line maps to the default.
				var result = Registry.GetValue(DiagnosticRegSubkey, settingName, defaultValue);
				return result == null ? defaultValue : result.ToString();
			}
			catch (Exception ex)
			{
				Log.Error(ex);
				// clients need to be prepared for the default to not get returned.
				// we're doing a "best effort" here.
			}
			// Reached only after a caught exception.
			return defaultValue;
		}
	}
}
