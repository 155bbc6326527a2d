// Stands in for Office (PowerPoint): the plot area of a chart. The stand-in's shapes hold no charts, so nothing implements it.
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.PowerPoint
{
    [ComImport, Guid("DBFBA200-A0FC-481A-B48A-442BF3710E35")]
    public interface PlotArea
    {
        double Left { get; set; }
        double Top { get; set; }
        double Width { get; set; }
        double Height { get; set; }
        double InsideLeft { get; set; }
        double InsideTop { get; set; }
        double InsideWidth { get; set; }
        double InsideHeight { get; set; }
    }
}
