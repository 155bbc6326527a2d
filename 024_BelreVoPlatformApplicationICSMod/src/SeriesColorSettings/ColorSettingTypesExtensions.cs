/*
 * Maps each ColorSettingType to a placeholder setting with default colors. Callers use that
 * placeholder to ask whether a type can apply to a series.
 */
using System;
using System.Diagnostics.Contracts;

namespace BelreVo.Platform.Application.ICS.Model.SeriesColorSettings
{
	public static class ColorSettingTypesExtensions {
		public static ISeriesColorSetting CreateDefaultSetting(this ColorSettingType @this) {
			switch (@this) {
				case ColorSettingType.Solid:
					// The Solid placeholder is marked automatic and leaves its color at the
					// default.
					return new SolidColorSetting(true);
				case ColorSettingType.AlternatingDays:
					return new AlternatingDaysColorSetting(default(System.Windows.Media.Color), default(System.Windows.Media.Color));
				case ColorSettingType.UpDown:
					return new UpDownColorSetting(default(System.Windows.Media.Color), default(System.Windows.Media.Color), default(System.Windows.Media.Color));
				case ColorSettingType.LegacyUpDown:
					return new LegacyUpDownColorSetting();
				case ColorSettingType.OffHour:
					return new OffHourColoring(default(System.Windows.Media.Color), default(System.Windows.Media.Color));
				case ColorSettingType.ActualEstimates:
					return new ActualEstimatesColorSetting(default(System.Windows.Media.Color), default(System.Windows.Media.Color));
				default:
					// An enum value with no case here throws instead of returning null.
					throw new ArgumentOutOfRangeException(nameof(@this));
			}
		}

		public static bool IsSettingSupported(this ColorSettingType @this, ICS_Series series) {
			Contract.Requires(series != null);
			// Each shown validity check reads only the series and draw style and never the colors,
			// so the default-colored placeholder is enough. The check runs against the series'
			// active draw style.
			var defaultSetting = @this.CreateDefaultSetting();
			return defaultSetting.IsSettingValidForSeries(series, series.ActiveDrawStyle);
		}
	}
}
