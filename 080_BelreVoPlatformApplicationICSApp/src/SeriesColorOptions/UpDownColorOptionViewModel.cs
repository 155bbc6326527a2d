/*
 * Edits the up/down colouring of one series as observable up and down colours, seeded from an
 * existing UpDownColorSetting. DefaultColors gives the view a palette of chart series colours plus
 * both current choices. Apply builds a new UpDownColorSetting and sends it to the series
 * asynchronously.
 */
using BelreVo.Platform.Application.ICS.Application.FdsChart;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Model.Proxies;
using BelreVo.Platform.Application.ICS.Model.SeriesColorSettings;
using BelreVo.Platform.Application.ICS.Model.Services;
using BelreVo.Platform.Application.ICS.Utilities;
using System;
using System.Collections.ObjectModel;
using System.Diagnostics.Contracts;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Media;

namespace BelreVo.Platform.Application.ICS.Application.SeriesColorOptions
{
	public class UpDownColorOptionViewModel : SeriesColorOptionViewModel
	{
		public Color DownColor
		{
			get { return _downColor.Value; }
			set { _downColor.Value = value; }
		}

		public Color UpColor
		{
			get { return _upColor.Value; }
			set { _upColor.Value = value; }
		}

		public ObservableCollection<Color> DefaultColors
		{
			get
			{
				// Rebuilt on each read. Missing choices are appended and the whole list is
				// reversed, so chart colours come out in reverse order. Example: chart [A,B], Up
				// U, Down D, both new: [A,B,U,D] → [D,U,B,A]. This ordering differs from the
				// off-hour palette.
				var list = new ObservableCollection<Color>( Services.GetServiceOrThrow<IChartWrapper>( ).GetSeriesColors( ) );

				if ( !list.Contains( UpColor ) )
					list.Add( UpColor );

				if ( !list.Contains( DownColor ) )
					list.Add( DownColor );

				return new ObservableCollection<Color>( list.Reverse( ) );
			}
		}

		public UpDownColorOptionViewModel( UpDownColorSetting modelSetting , SeriesProxy series , IServiceProvider services )
			: base( series , services )
		{
			Contract.Requires( null != modelSetting );

			_upColor = CreateProperty( nameof( UpColor ) , modelSetting.UpColor );
			_downColor = CreateProperty( nameof( DownColor ) , modelSetting.DownColor );
		}

		public override ColorSettingType ColorSettingType => ColorSettingType.UpDown;

		public override Task Apply( )
		{
			// The third value of the setting is read from the live presenter at the moment Apply
			// runs, not from the seed setting. If no presenter is found, it falls back to the host
			// neutral colour.
			var presenter = FdsChartSeriesPresenter.CreateConnectedPresenter( Services , _series.Name );

			var settings = new UpDownColorSetting( UpColor , DownColor , presenter?.SeriesColor ?? Services.GetServiceOrThrow<IHostSettingsService>( ).NeutralColor );

			return _series.SetColorAsync( settings );
		}

		private readonly ObservableProperty<Color> _upColor;
		private readonly ObservableProperty<Color> _downColor;
	}
}
