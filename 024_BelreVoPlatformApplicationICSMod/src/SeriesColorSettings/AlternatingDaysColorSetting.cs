/*
 * Color setting that alternates two colors by day, and it applies only to series in intraday mode.
 * A series accepts it only when one of its data sources maps the draw style's category type to the
 * category's alternating-days role. The colors pass unchanged into the transformation parameters
 * and the proxy.
 */
using System.Diagnostics.Contracts;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data.DataSource;
using JetBrains.Annotations;

namespace BelreVo.Platform.Application.ICS.Model.SeriesColorSettings {
	public class AlternatingDaysColorSetting : ISeriesColorSetting {
		[NotNull]
		private readonly System.Windows.Media.Color _color1;

		[NotNull]
		private readonly System.Windows.Media.Color _color2;

		[NotNull] public System.Windows.Media.Color Color1 => _color1;
		[NotNull] public System.Windows.Media.Color Color2 => _color2;

		public AlternatingDaysColorSetting(
			[NotNull] System.Windows.Media.Color color1,
			[NotNull] System.Windows.Media.Color color2 ) {
			_color1 = color1;
			_color2 = color2;
		}

		public string AssociatedRoleName( [NotNull]IcsDrawStyle drawStyle ) {
			// The draw style must be non-null because its category supplies the role name.
			Contract.Requires(null != drawStyle);
			return drawStyle.DrawStyleCategory.AlternatingDaysColorRole;
		}

		public ColorSettingType ColorSettingType => ColorSettingType.AlternatingDays;

		public bool IsSettingValidForSeries( [NotNull]ICS_Series series, IcsDrawStyle desiredDrawStyle ) {
			Contract.Requires(null != series);
			// The intraday test runs first, so the data-source scan is skipped for non-intraday
			// series.
			return series.IsIntradayMode && ColorSettingHelpers.RoleExists(AssociatedRoleName(desiredDrawStyle), series, desiredDrawStyle);
		}

		public ColorParameters GetTransformationParameters( IcsDrawStyle seriesDrawStyle )
		{
			// The draw style is ignored; only the two stored colors shape the parameters.
			return ColorParameters.CreateAlternatingDayParameters(Color1, Color2);
		}

		public SeriesColorSettingSerializationProxy CreateSerializationProxy()
		{
			// Color1 and Color2 here match the slots the proxy reads when it rebuilds this type.
			return new SeriesColorSettingSerializationProxy(ColorSettingType, color1: Color1, color2: Color2);
		}

		public bool Equals( ISeriesColorSetting other )
		{

			// Null or any other setting type compares unequal; otherwise both colors must match.
			var otherAsyncReports = other as AlternatingDaysColorSetting;
			if (otherAsyncReports == null) {
				return false;
			}

			return (Color1 == otherAsyncReports.Color1) && (Color2 == otherAsyncReports.Color2);
		}
	}
}
