// Stands in for Office (Excel): the charts embedded on a sheet, and the class behind it; the stand-in
// makes no charts, so a sheet's are none.
using System.Collections;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Excel
{
    [ComImport, Guid("EDCF68F7-A7AF-4F50-8D17-9CC5B17A2015")]
    public interface ChartObjects : IEnumerable
    {
        int Count { get; }
    }

    public class ChartObjectsClass : ChartObjects
    {
        public int Count => 0;
        public IEnumerator GetEnumerator() => new ChartObject[0].GetEnumerator();
    }
}
