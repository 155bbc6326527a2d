// Stands in for Office (Excel): the series of a chart (Chart.SeriesCollection()), and the class behind it. The
// stand-in draws no chart's parts, so a chart has no series.
using System.Collections;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Excel
{
    [ComImport, Guid("A3E842EB-B9DB-4FBA-994F-2B380C526577")]
    public interface SeriesCollection : IEnumerable
    {
        int Count { get; }
    }

    public class SeriesCollectionClass : SeriesCollection
    {
        public int Count => 0;

        public IEnumerator GetEnumerator()
        {
            yield break;
        }
    }
}
