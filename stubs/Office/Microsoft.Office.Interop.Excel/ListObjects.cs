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

        /// <summary>Makes a table of the cells; the stand-in makes no tables and refuses.</summary>
        ListObject Add(XlListObjectSourceType SourceType = XlListObjectSourceType.xlSrcRange, object Source = null, object LinkSource = null, XlYesNoGuess XlListObjectHasHeaders = XlYesNoGuess.xlGuess, object Destination = null);
    }

    public class ListObjectsClass : ListObjects
    {
        public int Count => 0;

        public ListObject Add(XlListObjectSourceType SourceType = XlListObjectSourceType.xlSrcRange, object Source = null, object LinkSource = null, XlYesNoGuess XlListObjectHasHeaders = XlYesNoGuess.xlGuess, object Destination = null)
        {
            throw A1.Error("Add method of ListObjects class failed: the stand-in makes no tables.");
        }
        public IEnumerator GetEnumerator() => new ListObject[0].GetEnumerator();
    }
}
