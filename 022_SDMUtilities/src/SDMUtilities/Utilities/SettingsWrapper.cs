using EvtaTra.Utilities;
using System;
using System.Linq;

namespace SDMUtilities.Utilities
{
	public static class SettingsWrapper
	{
		public class OnlineSettings : BaseSettings
		{
			/// <summary>
			/// Each OnlineSettings instance holds its own connector; the shared instance is created
			/// once in the static constructor.
			/// </summary>
			private DMVBLibB.SettingsConnector settingsConnector;

			public OnlineSettings()
			{
				settingsConnector = new DMVBLibB.SettingsConnector();
			}

			protected override string GetValue(string keyName, string valueName, string defaultValue)
			{
				return settingsConnector.GetValue(keyName, valueName) ?? defaultValue;
			}

			protected override void SetValue(string keyName, string valueName, string value)
			{
				settingsConnector.SetValue(keyName, valueName, value);
			}
		}

		public class RegistrySettings : BaseSettings
		{
			protected override string GetValue(string keyName, string valueName, string defaultValue)
			{
				// Registry.GetValue requires backslash separators, and it returns null when the
				// key does not exist, rather than the default value.
				var data = Microsoft.Win32.Registry.GetValue(ReplaceForwardSlash(keyName), valueName, defaultValue);
				return data?.ToString() ?? defaultValue;
			}

			protected override void SetValue(string keyName, string valueName, string value)
			{
				Microsoft.Win32.Registry.SetValue(ReplaceForwardSlash(keyName), valueName, value);
			}

			private string ReplaceForwardSlash(string path)
			{
				if (!string.IsNullOrEmpty(path))
				{
					return path.Replace("/", @"\");
				}

				return path;
			}
		}

		public static readonly OnlineSettings Online;
		public static readonly RegistrySettings Registry;
		static SettingsWrapper()
		{
			Online = new OnlineSettings();
			Registry = new RegistrySettings();
		}
	}

	public abstract class BaseSettings
	{
		protected abstract string GetValue(string keyName, string valueName, string defaultValue);
		protected abstract void SetValue(string keyName, string valueName, string value);

		/// <summary>
		/// Gets the setting value of the given key-value pair from the subKey. If any value is
		/// null or empty or the setting is not found, the default value is used. 
		/// </summary>
		public string GetStringValue(string keyName, string valueName, string defaultValue = null)
		{
			try
			{
				return GetValue(keyName, valueName, defaultValue);
			}
			catch (Exception e)
			{
				Logger.LogError(e);
				return defaultValue;
			}
		}

		/// <summary>
		/// Gets the setting value of the given key-value pair from the subKey. If any value is
		/// null or empty or the setting is not found, the default value is used. 
		/// </summary>
		public bool GetBooleanValue(string keyName, string valueName, bool defaultValue = false)
		{
			try
			{
				// An empty string is passed as the default so that a missing value falls back to
				// defaultValue. Convert.ToBoolean throws on text other than "True" or "False" in
				// any case, which is caught and also yields the default.
				var resultString = GetValue(keyName, valueName, string.Empty);
				//Bool is a value type its needs a default value other wise it will fail to parse and throw an exception. 
				return string.IsNullOrEmpty(resultString) ? defaultValue : Convert.ToBoolean(resultString);
			}
			catch (Exception e)
			{
				Logger.LogError(e);
				return defaultValue;
			}
		}

		/// <summary>
		/// Gets the setting value of the given key-value pair from the subKey. If any value is
		/// null or empty or the setting is not found, the default value is used. 
		/// </summary>
		public T GetEnumValue<T>(string keyName, string valueName, T defaultValue) where T : struct, IComparable, IConvertible, IFormattable
		{
			try
			{
				if (!typeof(T).IsEnum)
				{
					// The constraint cannot restrict T to enums, so this is checked at run time.
					// The exception is caught below and the default is returned.
					throw new ArgumentException($"{nameof(T)} type is not Enum");
				}

				var valueNameStr = GetValue(keyName, valueName, defaultValue.ToString());

				T result;
				return Enum.TryParse(valueNameStr, true, out result) ? result : defaultValue;
			}
			catch (Exception e)
			{
				Logger.LogError(e);
				return defaultValue;
			}
		}

		/// <summary>
		/// Gets the setting value of the given key-value pair from the subKey. If any value is
		/// null or empty or the setting is not found, the default value is used. 
		/// </summary>
		public int GetIntegerValue(string keyName, string valueName, int defaultValue)
		{
			try
			{
				var valueNameStr = GetValue(keyName, valueName, defaultValue.ToString());

				int result;
				return int.TryParse(valueNameStr, out result) ? result : defaultValue;
			}
			catch (Exception e)
			{
				Logger.LogError(e);
				return defaultValue;
			}
		}

		public void SetBooleanValue(string keyName, string valueName, bool value)
		{
			try
			{
				SetValue(keyName, valueName, value.ToString());
			}
			catch (Exception e)
			{
				Logger.LogError(e);
			}
		}

		public void SetStringValue(string keyName, string valueName, string value)
		{
			try
			{
				SetValue(keyName, valueName, value);
			}
			catch (Exception e)
			{
				Logger.LogError(e);
			}
		}

		public void SetIntegerValue(string keyName, string valueName, int value)
		{
			try
			{
				SetValue(keyName, valueName, value.ToString());
			}
			catch (Exception e)
			{
				Logger.LogError(e);
			}
		}
	}
}
