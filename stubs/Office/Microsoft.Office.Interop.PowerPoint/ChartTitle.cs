// Stands in for Office (PowerPoint): the title of a chart. The stand-in's shapes hold no charts, so nothing implements it.
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.PowerPoint
{
    [ComImport, Guid("17A047F0-91D9-4CAB-A1AB-45D6CE405A54")]
    public interface ChartTitle
    {
        string Text { get; set; }
    }
}
