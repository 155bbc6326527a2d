// Stands in for Office (Excel): a series of a chart. The stand-in makes no charts, so nothing implements it.
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Excel
{
    [ComImport, Guid("2B99D342-8792-4A5E-9154-61F801A8CB2E")]
    public interface Series
    {
        string Name { get; set; }
        string Formula { get; set; }
        dynamic Values { get; set; }
        dynamic XValues { get; set; }
        dynamic BubbleSizes { get; set; }
        dynamic AxisGroup { get; set; }
        dynamic PlotOrder { get; set; }
        dynamic Smooth { get; set; }
        dynamic Explosion { get; set; }
        dynamic InvertIfNegative { get; set; }
        dynamic HasLeaderLines { get; set; }
        dynamic LeaderLines { get; }
        dynamic HasDataLabels { get; set; }
        dynamic Format { get; }

        /// <summary>The series' data labels (a DataLabels), or one by index.</summary>
        dynamic DataLabels([Optional] object Index);

        object Delete();
    }
}
