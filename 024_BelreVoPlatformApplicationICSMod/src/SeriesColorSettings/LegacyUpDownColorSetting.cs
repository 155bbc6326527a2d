/*
 * Color setting that stores no colors and yields no transformation parameters. Its validity uses
 * the shared up/down rules together with the draw style category's plain color role.
 */
using System.Diagnostics.Contracts;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data.DataSource;

namespace BelreVo.Platform.Application.ICS.Model.SeriesColorSettings {
	public class LegacyUpDownColorSetting : ISeriesColorSetting {

		public string AssociatedRoleName(IcsDrawStyle drawStyle) {
			return drawStyle.DrawStyleCategory.ColorRole;
		}

		public ColorSettingType ColorSettingType => ColorSettingType.LegacyUpDown;

		public bool IsSettingValidForSeries(ICS_Series series, IcsDrawStyle desiredDrawStyle) {
			Contract.Requires(desiredDrawStyle != null);
			return UpDownColorHelpers.IsUpDownSettingValid(series, desiredDrawStyle.DrawStyleCategory.ColorRole, desiredDrawStyle);
		}

		public ColorParameters GetTransformationParameters(IcsDrawStyle seriesDrawStyle)
		{
			// Nill parameters mean this setting contributes no color transformation.
			return ColorParameters.Nill;
		}

		public SeriesColorSettingSerializationProxy CreateSerializationProxy()
		{
			// The proxy carries only the type, and restoring it needs no colors.
			return new SeriesColorSettingSerializationProxy(ColorSettingType.LegacyUpDown);
		}

		public bool Equals( ISeriesColorSetting other )
		{
			// Every two instances compare equal because the type holds no state.
			return other is LegacyUpDownColorSetting;
		}
	}
}
