/*
 * Base and factory for the per-type series colour editors. The first Create overload takes only a
 * ColorSettingType and builds a default setting from host settings and the series' current chart
 * colour. It then hands that setting to the second overload, which picks the concrete view model
 * for the setting's type. Subclasses report their type and implement Apply, which writes the
 * edited setting back through the shared SeriesProxy.
 */
using BelreVo.Platform.Application.ICS.Application.Infrastructure;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Application.FdsChart;
using BelreVo.Platform.Application.ICS.Model.Proxies;
using BelreVo.Platform.Application.ICS.Model.SeriesColorSettings;
using BelreVo.Platform.Application.ICS.Model.Services;
using System;
using System.Diagnostics.Contracts;
using System.Threading.Tasks;
using System.Windows.Media;

namespace BelreVo.Platform.Application.ICS.Application.SeriesColorOptions
{
	public abstract class SeriesColorOptionViewModel : ViewModelBase
	{
		public abstract ColorSettingType ColorSettingType { get; }

		public abstract Task Apply( );

		/// <summary>
		/// The host settings service is resolved before the switch, so every call needs it, even
		/// for Solid and LegacyUpDown, which never read it.
		/// </summary>
		public static SeriesColorOptionViewModel Create( ColorSettingType setting , SeriesProxy series , IServiceProvider services )
		{
			var hostSettings = services.GetServiceOrThrow<IHostSettingsService>();

			switch ( setting )
			{
				case ColorSettingType.Solid:
					// The first argument is true, and the colour is only a placeholder.
					return Create( new SolidColorSetting( true , default( Color ) ) , series , services );

				case ColorSettingType.AlternatingDays:
					return Create( new AlternatingDaysColorSetting( hostSettings.UpColor , hostSettings.DownColor ) , series , services );

				case ColorSettingType.UpDown:
					// The presenter may be null; the series then starts from the host neutral
					// colour. OffHour and ActualEstimates use the same fallback.
					var upDownSeriesPresenter = FdsChartSeriesPresenter.CreateConnectedPresenter( services , series.Name );
					Color upDownOriginalColor = upDownSeriesPresenter?.SeriesColor ?? hostSettings.NeutralColor;

					return Create( new UpDownColorSetting( hostSettings.UpColor , hostSettings.DownColor , upDownOriginalColor ) , series , services );

				case ColorSettingType.LegacyUpDown:
					return Create( new LegacyUpDownColorSetting( ) , series , services );

				case ColorSettingType.OffHour:
					var offHourSeriesPresenter = FdsChartSeriesPresenter.CreateConnectedPresenter( services , series.Name );
					Color offHourOriginalColor = offHourSeriesPresenter?.SeriesColor ?? hostSettings.NeutralColor;

					return Create( new OffHourColoring( offHourOriginalColor , hostSettings.DownColor ) , series , services );

				case ColorSettingType.ActualEstimates:
					var actEstSeriesPresenter = FdsChartSeriesPresenter.CreateConnectedPresenter( services , series.Name );
					Color actEstOriginalColor = actEstSeriesPresenter?.SeriesColor ?? hostSettings.NeutralColor;
					// The estimate colour is the actual colour with each channel shifted by 30
					// (see Deform), so the two stay related but can be told apart.
					Color estColor = Color.FromRgb( Deform( actEstOriginalColor.R ) , Deform( actEstOriginalColor.G ) , Deform( actEstOriginalColor.B ) );

					return Create( new ActualEstimatesColorSetting( actEstOriginalColor , estColor ) , series , services );

				default:
					throw new ArgumentOutOfRangeException( "setting" );
			}
		}

		/// <summary>
		/// Moves a channel by 30 without leaving 0..255: 240 → 210, 100 → 130, 225 → 255. Values
		/// above 225 go down, all others go up.
		/// </summary>
		private static byte Deform( byte toDeform )
		{
			return toDeform > 225 ? (byte)(toDeform - 30) : (byte)(toDeform + 30);
		}

		/// <summary>
		/// Casts the setting to the class its ColorSettingType names, so a setting whose type does
		/// not match its class throws InvalidCastException. Any unlisted type throws
		/// ArgumentOutOfRangeException.
		/// </summary>
		public static SeriesColorOptionViewModel Create( ISeriesColorSetting setting , SeriesProxy series , IServiceProvider services )
		{
			switch ( setting.ColorSettingType )
			{
				case ColorSettingType.Solid:
					return new AutoOrSolidColorOptionsViewModel( (SolidColorSetting)setting , series , services );

				case ColorSettingType.AlternatingDays:
					return new AlternatingDaysColorOptionsViewModel( (AlternatingDaysColorSetting)setting , series , services );

				case ColorSettingType.UpDown:
					return new UpDownColorOptionViewModel( (UpDownColorSetting)setting , series , services );

				case ColorSettingType.LegacyUpDown:
					// The legacy setting carries no values, so it is not passed on.
					return new LegacyUpdownColorOptionViewModel( series , services );

				case ColorSettingType.OffHour:
					return new OffHour.OffHourColorOptionViewModel( (OffHourColoring)setting , series , services );

				case ColorSettingType.ActualEstimates:
					return new ActEstColorOptionViewModel( (ActualEstimatesColorSetting)setting , series , services );

				default:
					throw new ArgumentOutOfRangeException( );
			}
		}

		/// <summary>
		/// Subclasses use _series in Apply to push their setting back to the model.
		/// </summary>
		protected SeriesColorOptionViewModel( SeriesProxy series , IServiceProvider services )
			: base( services )
		{
			Contract.Requires( null != series );
			Contract.Requires( null != services );

			_series = series;
		}

		protected readonly SeriesProxy _series;
	}
}
