/*
 * Color setting with one color for on-hour points and another for off-hour points, valid only in
 * intraday mode. A series accepts it only when one of its data sources maps the draw style's
 * category type to the category's off-hour role. The on-hour and off-hour colors go into the
 * transformation parameters and the proxy in that order.
 */
using System.Diagnostics.Contracts;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data.DataSource;
using JetBrains.Annotations;

namespace BelreVo.Platform.Application.ICS.Model.SeriesColorSettings {
	public class OffHourColoring  : ISeriesColorSetting {

		[NotNull]
		private readonly System.Windows.Media.Color _onHourColor;

		[NotNull]
		private readonly System.Windows.Media.Color _offHourColor;

		[NotNull] public System.Windows.Media.Color OnHourColor => _onHourColor;
		[NotNull] public System.Windows.Media.Color OffHourColor => _offHourColor;

		public OffHourColoring([NotNull] System.Windows.Media.Color onHourColor, [NotNull] System.Windows.Media.Color offHourColor) {
			_onHourColor = onHourColor;
			_offHourColor = offHourColor;
		}

		/// <summary>
		/// The role name comes from the draw style category, so the draw style must be non-null.
		/// </summary>
		public string AssociatedRoleName( [NotNull]IcsDrawStyle drawStyle ) {
			return drawStyle.DrawStyleCategory.OffHourColorRole;
		}

		public ColorSettingType ColorSettingType => ColorSettingType.OffHour;

		public bool IsSettingValidForSeries( [NotNull]ICS_Series series, IcsDrawStyle desiredDrawStyle ) {
			Contract.Requires(null != series);
			// Like alternating days, valid only in intraday mode.
			return series.IsIntradayMode && ColorSettingHelpers.RoleExists(AssociatedRoleName(desiredDrawStyle), series, desiredDrawStyle);
		}

		/// <summary>
		/// The draw style is ignored; the same two colors apply whatever the style.
		/// </summary>
		public ColorParameters GetTransformationParameters( IcsDrawStyle seriesDrawStyle )
		{
			return ColorParameters.CreateOffHourParameters(OnHourColor, OffHourColor);
		}

		public SeriesColorSettingSerializationProxy CreateSerializationProxy()
		{
			// The positional arguments fill Color1 with the on-hour color and Color2 with the
			// off-hour color, which matches how the proxy rebuilds this type.
			return new SeriesColorSettingSerializationProxy(ColorSettingType.OffHour, OnHourColor, OffHourColor);
		}

		public bool Equals( ISeriesColorSetting other )
		{
			// Null or any other setting type compares unequal; otherwise both colors must match.
			var otherAsyncReports = other as OffHourColoring;
			if (otherAsyncReports == null) {
				return false;
			}

			return (OnHourColor == otherAsyncReports.OnHourColor) && (OffHourColor == otherAsyncReports.OffHourColor);
		}
	}
}
