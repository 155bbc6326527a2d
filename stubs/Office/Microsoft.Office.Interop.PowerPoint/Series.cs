// Stands in for Office (PowerPoint): one series of a chart on a slide. The stand-in's shapes hold no charts, so nothing implements it.
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.PowerPoint
{
    [ComImport, Guid("ACEFA999-6D7A-4F6B-B70C-492F04063025")]
    public interface Series
    {
        string Name { get; set; }

        /// <summary>The category values, as an array.</summary>
        object XValues { get; set; }

        /// <summary>The series' values, as an array.</summary>
        object Values { get; set; }
    }
}
