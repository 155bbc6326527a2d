/*
 * Flat JSON record that can hold any color setting: its type, up to three colors and a flag.
 * Because serialization is opt-in, only the annotated private fields are written, under the fixed
 * property names given. Each setting fills the slots it needs, and CreateSettingFromProxy reads
 * the same slots back to rebuild the matching setting.
 */
using JetBrains.Annotations;
using Newtonsoft.Json;

namespace BelreVo.Platform.Application.ICS.Model.SeriesColorSettings {
	[JsonObject(MemberSerialization.OptIn)]
	public class SeriesColorSettingSerializationProxy {
		[JsonProperty("ColorSettingType")]
		private readonly ColorSettingType _colorSettingType;

		[JsonProperty("Color1")]
		private readonly System.Windows.Media.Color _color1;
		[JsonProperty("Color2")]
		private readonly System.Windows.Media.Color _color2;
		[JsonProperty("Color3")]
		private readonly System.Windows.Media.Color _color3;
		[JsonProperty("Flag")]
		private readonly bool _flag;

		public ColorSettingType ColorSettingType => _colorSettingType;
		
		public System.Windows.Media.Color Color1 => _color1;
		public System.Windows.Media.Color Color2 => _color2;
		public System.Windows.Media.Color Color3 => _color3;

		public bool Flag => _flag;

		/// <summary>
		/// Slots a setting does not use keep default(Color), with all channels zero, and a false
		/// flag.
		/// </summary>
		[JsonConstructor]
		public SeriesColorSettingSerializationProxy(ColorSettingType settingType, System.Windows.Media.Color color1 = default(System.Windows.Media.Color), System.Windows.Media.Color color2 = default(System.Windows.Media.Color), System.Windows.Media.Color color3 = default(System.Windows.Media.Color), bool flag = false)
		{
			_colorSettingType = settingType;
			_color1 = color1;
			_color2 = color2;
			_color3 = color3;
			_flag = flag;
		}

		[NotNull]
		public ISeriesColorSetting CreateSettingFromProxy()
		{

			// Slot use depends on the type. Solid reads Flag as its automatic switch and Color1,
			// UpDown reads up, down and neutral from Color1 to Color3, and LegacyUpDown reads
			// nothing. The other types read Color1 and Color2, and an unknown type throws.
			switch (ColorSettingType) {
				case ColorSettingType.Solid:
					return new SolidColorSetting(Flag, Color1);
				case ColorSettingType.AlternatingDays:
					return new AlternatingDaysColorSetting(Color1, Color2);
				case ColorSettingType.UpDown:
					return new UpDownColorSetting(Color1, Color2, Color3);
				case ColorSettingType.LegacyUpDown:
					return new LegacyUpDownColorSetting();
				case ColorSettingType.OffHour:
					return new OffHourColoring(Color1, Color2);
				case ColorSettingType.ActualEstimates:
					return new ActualEstimatesColorSetting(Color1, Color2);
				default:
					throw new System.ArgumentOutOfRangeException();
			}
		}
	}
}
