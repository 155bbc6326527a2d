// Stands in for Office (Excel): a workbook's data connections, and the class behind it; the stand-in
// connects to no data, so a workbook's are none.
using System.Collections;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Excel
{
    [ComImport, Guid("96696847-7075-429D-8D1B-63D7AE5D9EB2")]
    public interface Connections : IEnumerable
    {
        int Count { get; }
    }

    public class ConnectionsClass : Connections
    {
        public int Count => 0;
        public IEnumerator GetEnumerator() => new WorkbookConnection[0].GetEnumerator();
    }
}
