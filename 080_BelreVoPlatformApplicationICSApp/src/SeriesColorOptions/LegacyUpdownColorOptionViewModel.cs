/*
 * Colour option for the legacy up/down setting, which has no editable values: it adds no state to
 * the base class, and Apply always sends a new, empty LegacyUpDownColorSetting to the series.
 */
using BelreVo.Platform.Application.ICS.Model.Proxies;
using BelreVo.Platform.Application.ICS.Model.SeriesColorSettings;
using System;
using System.Threading.Tasks;

namespace BelreVo.Platform.Application.ICS.Application.SeriesColorOptions
{
	public class LegacyUpdownColorOptionViewModel : SeriesColorOptionViewModel
	{
		public LegacyUpdownColorOptionViewModel( SeriesProxy series, IServiceProvider services )
			: base( series, services )
		{
		}

		public override ColorSettingType ColorSettingType => ColorSettingType.LegacyUpDown;

		public override Task Apply( )
		{
			return _series.SetColorAsync( new LegacyUpDownColorSetting( ) );
		}
	}
}
