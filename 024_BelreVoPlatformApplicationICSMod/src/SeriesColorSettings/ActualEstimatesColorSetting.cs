/*
 * Color setting that gives actual values one color and estimates another, and it applies only to
 * series that are not in intraday mode. A series accepts it only when one of its data sources maps
 * the draw style's category type to the category's actual/estimates color role. The two colors
 * become the transformation parameters and fill the proxy's Color1 and Color2 slots, which is the
 * order the proxy reads them back in.
 */
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data.DataSource;
using JetBrains.Annotations;

namespace BelreVo.Platform.Application.ICS.Model.SeriesColorSettings {
	public class ActualEstimatesColorSetting : ISeriesColorSetting {
		[NotNull]
		private readonly System.Windows.Media.Color _actColor;
		
		[NotNull]
		private readonly System.Windows.Media.Color _estColor;

		[NotNull] public System.Windows.Media.Color ActualsColor => _actColor;

		[NotNull] public System.Windows.Media.Color EstimatesColor => _estColor;

		public ActualEstimatesColorSetting(
			[NotNull] System.Windows.Media.Color actualsColor,
			[NotNull] System.Windows.Media.Color estimatesColor ) {
			_actColor = actualsColor;
			_estColor = estimatesColor;
		}
		
		public string AssociatedRoleName( IcsDrawStyle drawStyle ) {
			return drawStyle.DrawStyleCategory.ActualEstimatesColorRole;
		}

		public ColorSettingType ColorSettingType => ColorSettingType.ActualEstimates;

		public bool IsSettingValidForSeries( ICS_Series series, IcsDrawStyle desiredDrawStyle ) {
			return !series.IsIntradayMode && ColorSettingHelpers.RoleExists(AssociatedRoleName(desiredDrawStyle), series, desiredDrawStyle);
		}

		public ColorParameters GetTransformationParameters( IcsDrawStyle seriesDrawStyle )
		{
			// The draw style is ignored, so every draw style gets the same two colors.
			return ColorParameters.CreateActEstParameters(_actColor, _estColor);
		}

		public SeriesColorSettingSerializationProxy CreateSerializationProxy()
		{
			return new SeriesColorSettingSerializationProxy(ColorSettingType, color1: ActualsColor, color2: EstimatesColor);
		}

		public bool Equals( ISeriesColorSetting other )
		{
			// Equality is by value. Null or any other setting type compares unequal, and same-type
			// settings match only when both colors match.
			var otherAsyncReports = other as ActualEstimatesColorSetting;
			if (otherAsyncReports == null) {
				return false;
			}

			return (ActualsColor == otherAsyncReports.ActualsColor) && (EstimatesColor == otherAsyncReports.EstimatesColor);
		}
	}
}
