using System;
using System.Threading;

namespace BelreVo.Utilities.Atlas
{
	/// <summary>
	/// This class maintains a <see cref="Lazy{T}"/> boolean value from the registry at the given path / named value.
	/// </summary>
	public class LazyRegistryBool
	{
		public bool Value
		{
			get { return _setting.Value; }
			set
			{
				// Write to registry
				RegistryHelper.SetRegistryBoolSetting(_registryPath, _settingName, value);

				// Update lazy object to newly written value
				_setting = new System.Lazy<bool>(() => value, LazyThreadSafetyMode.None);
			}
		}

		public LazyRegistryBool(string registryPath, string settingName, bool defaultVal)
		{
			_registryPath = registryPath;
			_settingName = settingName;
			// No synchronization is used for the first read. The value is read from storage once,
			// then cached.
			_setting = new System.Lazy<bool>(() => RegistryHelper.GetRegistryBoolSetting(
				registryPath, settingName, defaultVal), LazyThreadSafetyMode.None);
		}

		private System.Lazy<bool> _setting;
		private readonly string _registryPath;
		private readonly string _settingName;
	}
}
