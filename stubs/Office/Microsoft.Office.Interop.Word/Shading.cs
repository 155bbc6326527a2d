// Stands in for Office (Word): the shading and the borders of a selection or a table, and the classes behind them.
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Word
{
    [ComImport, Guid("7001FE34-E80B-4441-BD68-FE03DC51D134")]
    public interface Shading
    {
        WdColor BackgroundPatternColor { get; set; }
    }

    [ComImport, Guid("C34D5534-99C2-48B4-950D-B3733345AD5A")]
    public interface Borders
    {
        WdColor OutsideColor { get; set; }

        /// <summary>One side's border.</summary>
        [IndexerName("_Default")]
        Border this[WdBorderType Index] { get; }
    }

    [ComImport, Guid("2E1E2F0E-7E52-4F51-9B0B-1F0F8E7C3A55")]
    public interface Border
    {
        WdColor Color { get; set; }
        WdLineStyle LineStyle { get; set; }
        WdLineWidth LineWidth { get; set; }
        bool Visible { get; set; }
    }

    /// <summary>A single half-point line in the automatic colour, as Word draws a new table's.</summary>
    public class BorderClass : Border
    {
        public WdColor Color { get; set; } = WdColor.wdColorAutomatic;
        public WdLineStyle LineStyle { get; set; } = WdLineStyle.wdLineStyleSingle;
        public WdLineWidth LineWidth { get; set; } = WdLineWidth.wdLineWidth050pt;
        public bool Visible { get; set; } = true;
    }

    public class ShadingClass : Shading
    {
        public WdColor BackgroundPatternColor { get; set; } = WdColor.wdColorAutomatic;
    }

    public class BordersClass : Borders
    {
        private readonly Dictionary<WdBorderType, BorderClass> _sides = new Dictionary<WdBorderType, BorderClass>();

        public WdColor OutsideColor { get; set; } = WdColor.wdColorAutomatic;

        [IndexerName("_Default")]
        public Border this[WdBorderType Index] => _sides.TryGetValue(Index, out var side) ? side : _sides[Index] = new BorderClass();
    }
}
