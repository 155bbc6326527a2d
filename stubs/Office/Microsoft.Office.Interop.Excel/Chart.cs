// Stands in for Office (Excel): a chart, embedded or on its own sheet. The stand-in makes no charts.
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Excel
{
    [ComImport, Guid("1D66D3C4-4A8D-4D92-89C3-BDF11E43F7B9")]
    public interface Chart
    {
        string Name { get; set; }

        /// <summary>Writes a picture of the chart to a file.</summary>
        bool Export(string Filename, [Optional] object FilterName, [Optional] object Interactive);
    }
}
