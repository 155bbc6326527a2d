/*
 * Wraps WPF colors as automatic or defined chart color data, packs a chart color into an integer,
 * and fetches series fill or outline palettes from chart objects by forwarding to static
 * ChartColorData methods.
 */
using BelreVo.Interop.ZendeNia;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Media;

namespace BelreVo.Platform.WelleDor.Formatter.Controls.Extensions
{
	public static class ChartColorDataExtensions
	{
		public static ChartColorData AsAutomaticChartColor(this Color color)
		{
			return new AutomaticChartColor(color);
		}
		public static ChartColorData AsDefinedChartColor(this Color color)
		{
			return new DefinedChartColor(color);
		}
		public static Int32 AsBGRInteger(this ChartColorData color)
		{
			// Blue goes in the high byte, then green, then red in the low byte, and alpha is
			// dropped: R 0, G 174, B 239 gives 239×65536 + 174×256 = 15707648.
			return (color.Color.B << 16) + (color.Color.G << 8) + color.Color.R;
		}
		public static IEnumerable<ChartColorData> AsAutomaticChartColor(this IEnumerable<Color> colors)
		{
			// The Select is deferred, so fresh wrappers are built each time the result is
			// enumerated.
			return colors.Select(c => new AutomaticChartColor(c));
		}
		public static IEnumerable<ChartColorData> AsDefinedChartColor(this IEnumerable<Color> colors)
		{
			return colors.Select(c => new DefinedChartColor(c));
		}
		public static IEnumerable<ChartColorData> GetSeriesColorPalette(this BelreVo.Interop.ZendeNia.ALVATECChart chart)
		{
			return ChartColorData.GetSeriesColorPaletteFromChart(chart);
		}
		public static IEnumerable<ChartColorData> GetSeriesColorPalette(this BelreVo.Platform.WelleDor.WelleDorBase chart)
		{
			return ChartColorData.GetSeriesColorPaletteFromChart(chart);
		}
		public static IEnumerable<ChartColorData> GetSeriesOutlineColorPalette(this BelreVo.Interop.ZendeNia.ALVATECChart chart)
		{
			return ChartColorData.GetSeriesOutlineColorPaletteFromChart(chart);
		}
	}
}
