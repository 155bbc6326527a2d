/*
 * Single-color setting that stores a color and an automatic flag and is valid for every series. It
 * contributes no transformation parameters and serializes its color into Color1 and its flag into
 * Flag.
 */
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data.DataSource;
using JetBrains.Annotations;

namespace BelreVo.Platform.Application.ICS.Model.SeriesColorSettings {
	public class SolidColorSetting : ISeriesColorSetting {
		private readonly bool _isAutomatic;

		[NotNull]
		private readonly System.Windows.Media.Color _color;

		public bool IsAutomatic => _isAutomatic;

		[NotNull]
		public System.Windows.Media.Color Color => _color;

		/// <summary>
		/// The color defaults to default(Color) when it is left out, as the automatic placeholder
		/// does.
		/// </summary>
		public SolidColorSetting(bool isAutomatic, System.Windows.Media.Color color = default(System.Windows.Media.Color)) {
			_isAutomatic = isAutomatic;
			_color = color;
		}

		public string AssociatedRoleName( IcsDrawStyle drawStyle ) {

			// return a dummy value, since a solid color setting has no assocated dataset role
			return "UNDEFINED_COLOR_ROLE";
		}


		public ColorSettingType ColorSettingType => ColorSettingType.Solid;
		/// <summary>
		/// No check is made, so every series and draw style accepts this setting.
		/// </summary>
		public bool IsSettingValidForSeries( ICS_Series series, IcsDrawStyle desireDrawStyle ) {
			return true;
		}

		public ColorParameters GetTransformationParameters(IcsDrawStyle seriesDrawStyle) {
			// Nill parameters mean no color transformation is derived from this setting.
			return ColorParameters.Nill;
		}

		public SeriesColorSettingSerializationProxy CreateSerializationProxy() {
			// The flag slot carries IsAutomatic, which the proxy reads back as the constructor's
			// first argument.
			return new SeriesColorSettingSerializationProxy(ColorSettingType, Color, flag: IsAutomatic);
		}

		public bool Equals( ISeriesColorSetting other ) {
			var otherAsyncReports = other as SolidColorSetting;
			if (otherAsyncReports == null) {
				return false;
			}

			// Settings match only when both the color and the automatic flag match; null or other
			// types compare unequal.
			return (Color == otherAsyncReports.Color) && IsAutomatic == otherAsyncReports.IsAutomatic;
		}
	}
}
