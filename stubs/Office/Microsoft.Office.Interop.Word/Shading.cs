// Stands in for Office (Word): the shading and the borders of a selection, and the classes behind them.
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
    }

    public class ShadingClass : Shading
    {
        public WdColor BackgroundPatternColor { get; set; } = WdColor.wdColorAutomatic;
    }

    public class BordersClass : Borders
    {
        public WdColor OutsideColor { get; set; } = WdColor.wdColorAutomatic;
    }
}
