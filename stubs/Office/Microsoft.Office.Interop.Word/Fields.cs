// Stands in for Office (Word): the fields of a range; the stand-in's documents hold none.
using System.Collections;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Word
{
    [ComImport, Guid("7BCF1EF9-DD43-4DCE-9D93-6D371B3C722E")]
    public interface Fields : IEnumerable
    {
        int Count { get; }

        [IndexerName("_Default")]
        Field this[int Index] { get; }
    }

    public class FieldsClass : Fields
    {
        public int Count => 0;

        [IndexerName("_Default")]
        public Field this[int Index] => throw new COMException("The requested member of the collection does not exist.");

        public IEnumerator GetEnumerator() => new Field[0].GetEnumerator();
    }
}
