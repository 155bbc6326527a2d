using BelreVo.Interop.ZendeNia;
using BelreVo.Platform.WelleDor.Formatter.Controls.Extensions;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Windows.Media;

namespace BelreVo.Platform.WelleDor.Formatter.Controls
{
    /// <summary>
    /// A color paired with a mode. Automatic means it follows the chart's automatic color, and
    /// Defined means it is a fixed color. Elsewhere, "no color" is stored as null.
    /// </summary>
    public abstract class ChartColorData
    {
        /// <summary>
        /// Returns an automatic-type color converted from a Color.
        /// </summary>
        /// <param name="color">The color to use.</param>
        /// <returns>A color pair which is flagged as automatic.</returns>
        public static ChartColorData CreateAutomaticChartColor(Color color)
        {
            return new AutomaticChartColor(color);
        }
        /// <summary>
        /// Returns a defined-type color converted from a Color.
        /// </summary>
        /// <param name="color">The color to use.</param>
        /// <returns>A flagged, definitive color pair.</returns>
        public static ChartColorData CreateDefinedChartColor(Color color)
        {
            return new DefinedChartColor(color);
        }

        /// <summary>
        /// Builds a defined-color palette from the chart's color cycle, then pads it with black
        /// when the cycle has fewer than 16 entries, and with white as well when it has fewer than
        /// 15. For example, a cycle of 14 gives 16 entries.
        /// </summary>
        private static IEnumerable<ChartColorData> getColorPaletteFromChart(ALVATECChart chart, string attributePrefix)
        {
            List<ChartColorData> retVal = new List<ChartColorData>();
            Converters.FDSChartColorConverter converter = new Converters.FDSChartColorConverter();

            // The cycle length is read first. The per-index attribute names are built from it, for
            // example "SeriesColor0", "SeriesColor1".
            int chartColorCycleLength = (int)(chart as _DFDSChart).GetAttribute(string.Empty, GetFlags.Default, "SeriesColorCycle");
            for (int i = 0; i < chartColorCycleLength; i++)
            {
                int attr = (int)(chart as _DFDSChart).GetAttribute(string.Empty, GetFlags.ReturnInt, attributePrefix + i);
                // Chart ints are decoded through the same converter the UI uses, so the palette
                // matches how the values are displayed.
                Color c = (Color)converter.Convert(attr, typeof(Color), null,
                    System.Globalization.CultureInfo.CurrentCulture);
                retVal.Add(c.AsDefinedChartColor());
            }
            if (chartColorCycleLength < 16)
            {
                retVal.Add(Colors.Black.AsDefinedChartColor());
            }
            if (chartColorCycleLength < 15)
            {
                retVal.Add(Colors.White.AsDefinedChartColor());
            }
            return retVal;
        }

        /// <summary>
        /// The same palette, read from the chart control the charting application draws into
        /// (the WelleDor control): the colour cycle, then black and white when the cycle leaves room.
        /// </summary>
        public static IEnumerable<ChartColorData> GetSeriesColorPaletteFromChart(BelreVo.Platform.WelleDor.WelleDorBase chart)
        {
            var retVal = new List<ChartColorData>();
            var converter = new Converters.FDSChartColorConverter();
            var noFlags = BelreVo.Interop.WelleDorUnicode.GetFlags.GET_NO_FLAGS;
            int chartColorCycleLength = Convert.ToInt32(chart.GetAttribute(string.Empty, noFlags, "SeriesColorCycle"));
            for (int i = 0; i < chartColorCycleLength; i++)
            {
                int attr = Convert.ToInt32(chart.GetAttribute(string.Empty, noFlags, "SeriesColor" + i));
                Color c = (Color)converter.Convert(attr, typeof(Color), null, System.Globalization.CultureInfo.CurrentCulture);
                retVal.Add(c.AsDefinedChartColor());
            }
            if (chartColorCycleLength < 16)
            {
                retVal.Add(Colors.Black.AsDefinedChartColor());
            }
            if (chartColorCycleLength < 15)
            {
                retVal.Add(Colors.White.AsDefinedChartColor());
            }
            return retVal;
        }

        public static IEnumerable<ChartColorData> GetSeriesColorPaletteFromChart(ALVATECChart chart)
        {
            return getColorPaletteFromChart(chart, "SeriesColor");
        }
        public static IEnumerable<ChartColorData> GetSeriesOutlineColorPaletteFromChart(ALVATECChart chart)
        {
            return getColorPaletteFromChart(chart, "SeriesOutlineColor");
        }

        /// <summary>
        /// Color and IsAutomatic are fixed at construction. To change mode, create a new instance.
        /// </summary>
        protected ChartColorData(Color color, bool isAutomatic)
        {
            this.Color = color;
            this.IsAutomatic = isAutomatic;
        }
        public Color Color { get; private set; }
        public bool IsAutomatic { get; private set; }
    }
    /// <summary>
    /// A flagged, automatic color.
    /// </summary>
    internal class AutomaticChartColor : ChartColorData
    {
        public AutomaticChartColor(Color color) : base(color, true) { }
    }

    /// <summary>
    /// A flagged, definitive color.
    /// </summary>
    internal class DefinedChartColor : ChartColorData
    {
        public DefinedChartColor(Color color) : base(color, false) { }
    }

    /// <summary>
    /// A flagged, no color (-1).
    /// </summary>
    internal class NoneChartColor : ChartColorData
    {
        /// <summary>
        /// We don't care if it's automatic because the color doesn't actually matter -
        /// it's the mode that does.
        /// 
        /// However, I have to pass something, so we set the color.
        /// </summary>
        public NoneChartColor() : base(new Color(), false)
        {
        }
    }
}
