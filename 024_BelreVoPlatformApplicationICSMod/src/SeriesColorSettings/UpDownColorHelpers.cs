using System.Diagnostics.Contracts;
using BelreVo.Interop.WelleDor;
using BelreVo.Platform.Application.ICS.General;

namespace BelreVo.Platform.Application.ICS.Model.SeriesColorSettings {
	internal static class UpDownColorHelpers {
		/// <summary>
		/// Comparison series never qualify. Otherwise the role must exist, the price/volume rule
		/// must pass and the series must have no color threshold; a null threshold counts as empty.
		/// </summary>
		public static bool IsUpDownSettingValid( ICS_Series series, string roleName, IcsDrawStyle desiredDrawStyle ) {
			Contract.Requires(null != series);

			if (series is ICS_CompSeries) {
				return false;
			}
			var upDownMakesSenseForDrawStyle = SupportsUpDownColorsSpecializedForPriceVolume(series, desiredDrawStyle);

			var thresholdsAreEmpty = string.IsNullOrEmpty(series.ColorThreshold);

			var isValid = ColorSettingHelpers.RoleExists(roleName, series, desiredDrawStyle) && upDownMakesSenseForDrawStyle &&
							  thresholdsAreEmpty;
			return isValid;
		}



		/// <summary>
		/// Series that are neither price nor volume always pass. Price or volume series fail when
		/// the given draw style is HiLo, and outside the time-dates data mode.
		/// </summary>
		private static bool SupportsUpDownColorsSpecializedForPriceVolume( ICS_Series series, IcsDrawStyle drawStyle ) {
			Contract.Requires(null != series);

			bool isValid;
			if (!series.IsPriceSeries && !series.IsVolumeSeries) {
				isValid = true;
			} else if (drawStyle.FdsChartDrawStyle == DrawStyle.FC_DRAW_HLC) {

				isValid = false;
			} else if (series.GetMode() != DataMode.DM_TIMEDATES) {

				isValid = false;
			} else {
				isValid = true;
			}

			return isValid;
		}
	}
}
