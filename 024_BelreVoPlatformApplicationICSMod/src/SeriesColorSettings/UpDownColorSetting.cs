/*
 * Color setting with up, down and neutral colors. Its validity comes from the shared up/down
 * helper, which rejects comp series and series with a non-empty color threshold. The helper also
 * rejects price or volume series under the HLC draw style or outside time-dates mode, and it
 * requires the category's absolute color role on a data source. It overrides object equality and
 * hashing so value comparison also works through object.
 */
using System.Diagnostics.Contracts;
using BelreVo.Interop.WelleDor;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data.DataSource;
using JetBrains.Annotations;

namespace BelreVo.Platform.Application.ICS.Model.SeriesColorSettings {
	public class UpDownColorSetting : ISeriesColorSetting {
		private readonly System.Windows.Media.Color _upColor;
		
		private readonly System.Windows.Media.Color _downColor;
		
		private readonly System.Windows.Media.Color _neturalColor;

		public System.Windows.Media.Color UpColor => _upColor;
		public System.Windows.Media.Color DownColor => _downColor;
		public System.Windows.Media.Color NeutralColor => _neturalColor;

		public UpDownColorSetting([NotNull] System.Windows.Media.Color upColor, [NotNull] System.Windows.Media.Color downColor, [NotNull] System.Windows.Media.Color neutralColor) {
			_upColor = upColor;
			_downColor = downColor;
			_neturalColor = neutralColor;
		}

		public string AssociatedRoleName( IcsDrawStyle drawStyle ) {
			Contract.Requires(null != drawStyle);
			return drawStyle.DrawStyleCategory.AbsoluteColorRole;
		}

		public ColorSettingType ColorSettingType => ColorSettingType.UpDown;

		public bool IsSettingValidForSeries( ICS_Series series, IcsDrawStyle desiredDrawStyle ) {
			// The role passed in is the same AbsoluteColorRole that AssociatedRoleName returns.
			return UpDownColorHelpers.IsUpDownSettingValid(series, desiredDrawStyle.DrawStyleCategory.AbsoluteColorRole, desiredDrawStyle);
		}

		public ColorParameters GetTransformationParameters( IcsDrawStyle seriesDrawStyle )
		{
			// For the candle draw style, all three parameter slots receive DownColor instead of
			// the up/down/neutral triple.
			if (seriesDrawStyle.FdsChartDrawStyle == DrawStyle.FC_DRAW_CANDLE)
			{
				return ColorParameters.CreateUpDownParameters(DownColor, DownColor, DownColor);
			}

			return ColorParameters.CreateUpDownParameters(UpColor, DownColor, NeutralColor);
		}

		public SeriesColorSettingSerializationProxy CreateSerializationProxy()
		{
			// The order up, down, neutral fills Color1 to Color3, which is the order the proxy
			// passes back to the constructor.
			return new SeriesColorSettingSerializationProxy(ColorSettingType, UpColor, DownColor, NeutralColor);
		}

		/// <summary>
		/// Null gives false and the same reference gives true. Otherwise the exact runtime types
		/// must match, so a derived type never equals this one.
		/// </summary>
		private bool EqualsPreamble(object obj)
		{
			if (obj == null) {
				return false;
			}

			if (ReferenceEquals(this, obj)) {
				return true;
			}

			if (GetType() != obj.GetType()) {
				return false;
			}

			return true;
		}

		public override bool Equals( object obj ) {
			// The preamble screens type and null first, then the interface Equals compares the
			// three colors.
			return EqualsPreamble(obj) && Equals(obj as UpDownColorSetting);
		}

		public override int GetHashCode()
		{
			// The XOR of the three color hashes depends only on the compared values, so equal
			// settings hash equally.
			return _upColor.GetHashCode() ^ _downColor.GetHashCode() ^ _neturalColor.GetHashCode();
		}

		public bool Equals( ISeriesColorSetting other )
		{
			// Null or any other setting type compares unequal; otherwise all three colors must
			// match.
			var otherAsyncReports = other as UpDownColorSetting;
			if (otherAsyncReports == null) {
				return false;
			}

			return (UpColor == otherAsyncReports.UpColor) && (NeutralColor == otherAsyncReports.NeutralColor) && (DownColor == otherAsyncReports.DownColor);
		}
	}
}
