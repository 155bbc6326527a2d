/*
 * Edits the off-hour colouring of one series as two observable colours, on-hour and off-hour,
 * seeded from an existing OffHourColoring. DefaultColors gives the view a palette built from the
 * chart's series colours plus both current choices. Apply packs the two colours into a new
 * OffHourColoring and sends it to the series asynchronously.
 */
using BelreVo.Platform.Application.ICS.Model.Proxies;
using BelreVo.Platform.Application.ICS.Utilities;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Model.SeriesColorSettings;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Diagnostics.Contracts;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Media;

namespace BelreVo.Platform.Application.ICS.Application.SeriesColorOptions.OffHour
{
	public class OffHourColorOptionViewModel : SeriesColorOptionViewModel
	{
		public Color OnHourColor
		{
			get { return _onHourColor.Value; }
			set { _onHourColor.Value = value; }
		}

		public Color OffHourColor
		{
			get { return _offHourColor.Value; }
			set { _offHourColor.Value = value; }
		}

		public ObservableCollection<Color> DefaultColors
		{
			get
			{
				// Rebuilt on each read. The chart colours are reversed, missing choices are
				// appended, and the whole list is reversed back, so new choices lead and chart
				// colours keep their order. Example: chart [A,B], OffHour X, OnHour Y, both new:
				// [B,A] → [B,A,X] → [B,A,X,Y] → [Y,X,A,B]. A colour already in the chart list is
				// not added a second time.
				IList<Color> list = new List<Color>( Services.GetServiceOrThrow<IChartWrapper>( ).GetSeriesColors( ).Reverse( ) );

				if ( !list.Contains( OffHourColor ) )
					list.Add( OffHourColor );

				if ( !list.Contains( OnHourColor ) )
					list.Add( OnHourColor );

				return new ObservableCollection<Color>( list.Reverse( ) );
			}
		}

		public OffHourColorOptionViewModel( OffHourColoring modelSetting , SeriesProxy series , IServiceProvider services )
			: base( series , services )
		{
			Contract.Requires( null != modelSetting );

			// Both values come only from the passed setting, so a null modelSetting fails here as
			// well as at the contract.
			_onHourColor = CreateProperty( nameof( OnHourColor ) , modelSetting.OnHourColor );
			_offHourColor = CreateProperty( nameof( OffHourColor ) , modelSetting.OffHourColor );
		}

		public override ColorSettingType ColorSettingType => ColorSettingType.OffHour;

		public override Task Apply( )
		{
			return _series.SetColorAsync( new OffHourColoring( OnHourColor , OffHourColor ) );
		}

		private readonly ObservableProperty<Color> _onHourColor;
		private readonly ObservableProperty<Color> _offHourColor;
	}
}
