// Stands in for Office (Excel): the tables of a sheet, and the class behind it; the stand-in makes no
// tables, so a sheet's are none.
using System.Collections;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Excel
{
    [ComImport, Guid("0FA09890-B58B-4FA8-9CFD-41431026763A")]
    public interface ListObjects : IEnumerable
    {
        int Count { get; }
    }

    public class ListObjectsClass : ListObjects
    {
        public int Count => 0;
        public IEnumerator GetEnumerator() => new ListObject[0].GetEnumerator();
    }
}
