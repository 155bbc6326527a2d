/*
 * Applies a series colour setting to a chart series presenter. The public Apply first clears what
 * an earlier setting may have left on the presenter, then casts the setting by its
 * ColorSettingType and calls the matching private overload. Only the Solid and UpDown overloads
 * change the presenter.
 */
using BelreVo.Platform.Application.ICS.Application.FdsChart;
using BelreVo.Platform.Application.ICS.Model.SeriesColorSettings;
using System;
using System.Diagnostics.Contracts;

namespace BelreVo.Platform.Application.ICS.Application.SeriesColorOptions
{
    public static class SeriesColorSettingViewExtensions
    {
        public static void Apply(this ISeriesColorSetting @this, FdsChartSeriesPresenter seriesPresenter)
        {
            Contract.Requires( null != @this );
			Contract.Requires( null != seriesPresenter );

			// This must run before the type switch. Otherwise a forced outline left by an UpDown
			// setting would survive a change to another type.
			PreventStateLeak( seriesPresenter );

			switch ( @this.ColorSettingType )
			{
				case ColorSettingType.Solid:
					Apply( (SolidColorSetting)@this , seriesPresenter );
					break;

				case ColorSettingType.AlternatingDays:
					Apply( (AlternatingDaysColorSetting)@this , seriesPresenter );
					break;

				case ColorSettingType.OffHour:
					Apply( (OffHourColoring)@this , seriesPresenter	);
					break;

				case ColorSettingType.UpDown:
					Apply( (UpDownColorSetting)@this , seriesPresenter );
					break;

				case ColorSettingType.LegacyUpDown:
					Apply( (LegacyUpDownColorSetting)@this , seriesPresenter );
					break;

				case ColorSettingType.ActualEstimates:
					Apply( (ActualEstimatesColorSetting)@this , seriesPresenter );
					break;

				default:
					throw new ArgumentOutOfRangeException( );
			}
		}

		/// <summary>
		/// The outline is reset only when IsOutlineColorForced is set, and the flag is then
		/// cleared, so outline colours this code did not force are left alone.
		/// </summary>
		private static void PreventStateLeak( FdsChartSeriesPresenter seriesPresenter )
		{ 
			seriesPresenter.ResetSeriesColor();

			if ( seriesPresenter.IsOutlineColorForced )
			{
				seriesPresenter.ResetSeriesOutlineColor();
				seriesPresenter.IsOutlineColorForced = false;
			}
		}

		private static void Apply( SolidColorSetting setting , FdsChartSeriesPresenter seriesPresenter )
		{
			// An automatic setting keeps the colour just reset by PreventStateLeak.
			if ( !setting.IsAutomatic )
				seriesPresenter.SeriesColor = setting.Color;
		}

		private static void Apply( ActualEstimatesColorSetting setting , FdsChartSeriesPresenter seriesPresenter )
		{
		}

		private static void Apply( AlternatingDaysColorSetting setting , FdsChartSeriesPresenter seriesPresenter )
		{
		}

		private static void Apply( OffHourColoring setting , FdsChartSeriesPresenter seriesPresenter )
		{
		}

		private static void Apply( UpDownColorSetting setting , FdsChartSeriesPresenter seriesPresenter )
		{
			// Only the OHLC draw style gets the up colour as its outline. The outline is marked as
			// forced so the next Apply resets it.
			if ( seriesPresenter.DrawStyle == Interop.WelleDor.DrawStyle.FC_DRAW_OHLC )
			{
				seriesPresenter.SeriesOutlineColor = setting.UpColor;
				seriesPresenter.IsOutlineColorForced = true;
			}
		}

		private static void Apply( LegacyUpDownColorSetting setting , FdsChartSeriesPresenter seriesPresenter )
		{
		}
	}
}
