/*
 * Reads a control's stored popout settings by key, using the Size and Point converters, and stamps
 * the key name onto the returned object. It returns null when the store yields nothing for that
 * key.
 */
#region Imports

using Newtonsoft.Json;

using BelreVo.TaskPane.Lib;

#endregion Imports

namespace BelreVo.TaskPane.Popout
{
	public static class ReadWriteSettings
	{
		public static PopoutControlSettings ReadPopableSettings(string keyName)
		{
			PopoutControlSettings settings = ((SettingStore)Globals.PopoutRegistry).ReadObject<PopoutControlSettings>(
				keyName,
				new JsonConverter[]
				{
					new SizeConverter(),
					new PointConverter(),
				});
			if (settings != null)
			{
				PopoutControlSettings control = settings as PopoutControlSettings;
				if (control != null)
				{
					control.KeyName = keyName;
					return control;
				}
			}
			return null;
		}
	}
}
